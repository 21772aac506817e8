' Models an angular dimension: a center and two span points define two rays, and the entity
' measures the angle between them and draws an arc with arrowheads, extension lines and formatted
' text. Edits to the four grip points arrive through validation handlers on the stored vectors.
' Each handler re-derives the radius, the unit directions U0, U1 and Ut, the angle and the
' direction flag, and then moves the dependent points onto the new radius. The shared helpers
' SyncTextLocation and SyncGraphicalPoints rebuild the derived points, the start and sweep angles
' and the text placement from that state. The nested cDimensionAngular does text layout, drawing,
' hit testing, snapping, copying, file IO and geometric transforms. CausesValidation is switched
' off around every internal point assignment so that one handler does not set off another.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Reflection

Public Class eDimensionAngular
    Inherits eEntity
    Implements IeAnnotation

    ''' <summary>
    ''' Unsigned angle between the two span rays in radians, normalised by the span handlers into
    ''' the range 0 to pi.
    ''' </summary>
    Private lAngle As Double
    ''' <summary>
    ''' Private format that is used only while OverrideFormat is true; Init clones it from the panel
    ''' default.
    ''' </summary>
    Private lAngleFormat As AngleFormat
    ''' <summary>
    ''' Arrow style drawn at the Span0 end; it also decides whether SyncGraphicalPoints suppresses
    ''' the tangential extension.
    ''' </summary>
    Private lArrowStyle As ArrowStyleEnum = ArrowStyleEnum.CircleFilled
    Private lArrowScale As Double = 1.0
    ''' <summary>
    ''' Arrow style drawn at the Span1 end; it follows lArrowStyle whenever lArrowStyleDifferent is
    ''' false.
    ''' </summary>
    Private lArrowStyle1 As ArrowStyleEnum = ArrowStyleEnum.CircleFilled
    Private lArrowStyleDifferent As Boolean
    ''' <summary>
    ''' True when the sweep from Span0 to Span1 runs counterclockwise. It picks the sign of every
    ''' rotation used to place the text, the arrow tails and the tangential extensions.
    ''' </summary>
    Private lExtentsCounterClockwise As Boolean
    Private lFlipText As Boolean
    Private lIsEditing As Boolean
    ''' <summary>
    ''' Rotated rectangle around the rendered text, filled by CalculateLayoutBox; its width decides
    ''' whether the text fits inside the arc.
    ''' </summary>
    Protected lLayoutBox As New BoxRotated
    Private lMask As Boolean = True
    ''' <summary>
    ''' Absolute value of lAngle; this is the number that gets formatted into the "&lt;&gt;"
    ''' placeholder.
    ''' </summary>
    Private lMeasurement As Double
    ''' <summary>
    ''' Multiplies the entity list's annotation scale for the font size, the arrow size, the gap and
    ''' the extension lengths.
    ''' </summary>
    Private lMetaScale As Double = 1.0
    Private lOverrideFormat As Boolean
    ''' <summary>
    ''' One vector per PointType value, indexed by the enum. Center, Span0, Span1 and TextLocation
    ''' are the grip points, and the rest are rebuilt by SyncGraphicalPoints.
    ''' </summary>
    Protected lPoints([Enum].GetValues(GetType(PointType)).Length - 1) As Vector2d
    ''' <summary>
    ''' Common distance from the center to both span points; dragging the text also resets it to the
    ''' text's distance from the center.
    ''' </summary>
    Private lRadius As Double
    ''' <summary>
    ''' Start and sweep of the drawn arc, recomputed from U0 and U1 in SyncGraphicalPoints and used
    ''' for drawing and arc hit tests.
    ''' </summary>
    Private lStartAngle, lSweepAngle As Double
    Protected lTextRenderer As New MainClassLibrary.TextRenderer
    ''' <summary>
    ''' Template text; every "&lt;&gt;" is replaced by the formatted measurement before it goes to
    ''' lTextRenderer.
    ''' </summary>
    Protected lText As String = "<>"
    Protected lTextStyle As TextStyle

    ''' <summary>
    ''' Center when the text fits inside the arc, otherwise Left or Right, with the text placed just
    ''' past Span1; SyncTextLocation sets it.
    ''' </summary>
    Private lTextAlignment As HorizontalAlignmentEnum = HorizontalAlignmentEnum.Center

    ''' <summary>
    ''' Passed as the size argument to GetArrowScale and also scaled directly in SyncTextLocation,
    ''' so changing it moves both the extension lengths and the offset of text that sits outside the
    ''' arc.
    ''' </summary>
    Private Const Extension As Double = 0.05
    Private Const Gap As Double = 0.03

    ''' <summary>
    ''' Unit directions from the center to Span0 and Span1. The defaults (+x and +y) make a new
    ''' dimension a right angle.
    ''' </summary>
    Protected U0 As New Vector2d(1.0, 0.0)
    Protected U1 As New Vector2d(0.0, 1.0)
    ''' <summary>
    ''' Unit direction from the center to the text location; CalculateLayoutBox rotates the text box
    ''' so that it lines up with this direction.
    ''' </summary>
    Protected Ut As Vector2d = Vector2d.UnitVector(New Vector2d(1.0, 1.0))

    <Units("rad")>
    Public ReadOnly Property Angle As Double
        Get
            Return lAngle
        End Get
    End Property

    Public ReadOnly Property AngleFormat As AngleFormat
        Get
            Return lAngleFormat
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0.1, 3.0, False, False, False)>
    Public Property ArrowScale As Double
        Get
            Return lArrowScale
        End Get
        Set(value As Double)
            ' Like the other guarded setters, this one throws unless the entity has been opened
            ' for editing.
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lArrowScale = value
        End Set
    End Property

    Public Property ArrowStyle As ArrowStyleEnum
        Get
            Return lArrowStyle
        End Get
        Set(value As ArrowStyleEnum)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lArrowStyle = value
            ' While both ends share one style, this keeps the Span1 arrow in step.
            If Not lArrowStyleDifferent Then lArrowStyle1 = value
            ' The arrow style can switch the tangential extensions on or off, so the derived
            ' points are rebuilt.
            SyncGraphicalPoints(Me)
        End Set
    End Property

    Public Property ArrowStyle1 As ArrowStyleEnum
        Get
            Return lArrowStyle1
        End Get
        Set(value As ArrowStyleEnum)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            ' Writes are ignored unless ArrowStyleDifferent is already true, so callers must set
            ' that flag first, as AssignPartialHomogeneous does.
            If lArrowStyle1 = value Then Return
            If Not lArrowStyleDifferent Then Return
            lArrowStyle1 = value
        End Set
    End Property

    Public Property ArrowStyleDifferent As Boolean
        Get
            Return lArrowStyleDifferent
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            ' Toggling the flag in either direction resets ArrowStyle1 to ArrowStyle. For example,
            ' turning it off with styles A and B leaves both ends at A, and turning it on starts
            ' the second end from A as well.
            If lArrowStyleDifferent = value Then Return
            lArrowStyleDifferent = value
            If lArrowStyle <> lArrowStyle1 Then
                lArrowStyle1 = lArrowStyle
                SyncGraphicalPoints(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Narrows the base entity class to cDimensionAngular so that the layout-box and bounding-box
    ''' routines can be reached.
    ''' </summary>
    Public Overloads ReadOnly Property EntityClass As cDimensionAngular
        Get
            Return CType(MyBase.EntityClass, cDimensionAngular)
        End Get
    End Property

    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Center As Vector2d
        Get
            Return lPoints(PointType.Center)
        End Get
    End Property

    Public Property ExtentsCounterClockwise As Boolean
        Get
            Return lExtentsCounterClockwise
        End Get
        Friend Set(value As Boolean)
            lExtentsCounterClockwise = value
        End Set
    End Property

    ''' <summary>
    ''' CalculateLayoutBox overwrites this on every layout, so a value set from outside lasts only
    ''' until the next layout.
    ''' </summary>
    Public Property FlipText As Boolean
        Get
            Return lFlipText
        End Get
        Set(value As Boolean)
            lFlipText = value
        End Set
    End Property

    Public ReadOnly Property HorizontalAlignment As HorizontalAlignmentEnum Implements IeAnnotation.HorizontalAlignment
        Get
            ' Always reports Center; the real placement is in TextAlignment.
            Return HorizontalAlignmentEnum.Center
        End Get
    End Property

    Public Overridable Property IsEditing As Boolean Implements IeAnnotation.IsEditing
        Get
            Return lIsEditing
        End Get
        Protected Set(value As Boolean)
            lIsEditing = value
        End Set
    End Property

    Public ReadOnly Property IsWidthVariable As Boolean Implements IeAnnotation.IsWidthVariable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The same rotated box serves as both the layout box and the fitted layout box.
    ''' </summary>
    Public Overridable ReadOnly Property LayoutBox As BoxRotated Implements IeAnnotation.LayoutBox, IeAnnotation.LayoutBoxFitted
        Get
            Return lLayoutBox
        End Get
    End Property

    Public Property Mask As Boolean Implements IeMask.Mask
        Get
            Return lMask
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lMask = value
        End Set
    End Property

    <Units("rad")>
    Public ReadOnly Property Measurement As Double
        Get
            Return lMeasurement
        End Get
    End Property

    Public Property MetaScale As Double Implements IeAnnotation.MetaScale
        Get
            Return lMetaScale
        End Get
        Set(value As Double)
            ' No open check here; changing the scale immediately reformats the text and re-lays it
            ' out.
            lMetaScale = value
            UpdateTextInternal()
        End Set
    End Property

    Public Property OverrideFormat As Boolean
        Get
            Return lOverrideFormat
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            If lOverrideFormat = value Then Return
            ' The handler is detached before the flag changes so that a format no longer in use
            ' stops driving updates.
            If lOverrideFormat Then
                RemoveHandler lAngleFormat.Changed, AddressOf AngleFormat_Changed
            End If
            lOverrideFormat = value
            If lOverrideFormat Then
                ' The current panel default is copied into the private format first, so the
                ' override starts from identical settings and the existing text needs no
                ' reformatting.
                TormeVex.AngleFormat.Match(CadPanel.AngleFormatDimensionDefault, lAngleFormat)
                AddHandler lAngleFormat.Changed, AddressOf AngleFormat_Changed
            Else
                ' Turning the override off reformats the text with the panel default.
                UpdateTextInternal()
            End If
        End Set
    End Property

    <UnitsProvider("CadPanel", 2)>
    Public Property Radius As Double
        Get
            Return lRadius
        End Get
        Friend Set(value As Double)
            lRadius = value
        End Set
    End Property

    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Span0 As Vector2d
        Get
            Return lPoints(PointType.Span0)
        End Get
    End Property

    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Span1 As Vector2d
        Get
            Return lPoints(PointType.Span1)
        End Get
    End Property

    <Units("rad")>
    Public ReadOnly Property StartAngle As Double
        Get
            Return lStartAngle
        End Get
    End Property

    Public ReadOnly Property SubBoxes As IEnumerable(Of BoxRotated) Implements IeAnnotation.SubBoxes
        Get
            ' The text occupies a single box, so that box is the only sub-box.
            Return New BoxRotated() {lLayoutBox}
        End Get
    End Property

    <Units("rad")>
    Public ReadOnly Property SweepAngle As Double
        Get
            Return lSweepAngle
        End Get
    End Property

    Public Overridable Property Text As String Implements IeText.Text
        Get
            Return lText
        End Get
        Set(value As String)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lText = value
            ' This is the same substitution as in UpdateTextInternal. For example, "A=<>" becomes
            ' "A=" followed by the measurement formatted in the panel's angle units.
            lTextRenderer.Text = lText.Replace("<>", If(lOverrideFormat, lAngleFormat, CadPanel.AngleFormatDimensionDefault).GetFormattedString(lMeasurement, CadPanel.RadianUnits))
            ' The layout box must be current before SyncTextLocation, which compares the arc
            ' length with the box width.
            EntityClass.CalculateLayoutBox(Me)
            SyncTextLocation(Me)
        End Set
    End Property

    Public ReadOnly Property TextAlignment As HorizontalAlignmentEnum
        Get
            Return lTextAlignment
        End Get
    End Property

    Public ReadOnly Property TextLocation As Vector2d Implements IeAnnotation.TextLocation
        Get
            Return lPoints(PointType.TextLocation)
        End Get
    End Property

    Public ReadOnly Property TextRenderer As MainClassLibrary.TextRenderer Implements IeAnnotation.TextRenderer
        Get
            Return lTextRenderer
        End Get
    End Property

    Public Overridable Property TextStyle As TextStyle Implements IeTextStyle.TextStyle
        Get
            Return lTextStyle
        End Get
        Set(value As TextStyle)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            ' The Closed handler is kept only while the entity has a nonzero handle, matching the
            ' subscriptions made in OnHandleChanged.
            If (lTextStyle IsNot Nothing) AndAlso (Handle <> 0) Then
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If
            lTextStyle = value
            If (lTextStyle IsNot Nothing) AndAlso (Handle <> 0) Then
                AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
                EntityClass.CalculateLayoutBox(Me)
                SyncTextLocation(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The width always comes from the layout box, and the setter ignores its value.
    ''' </summary>
    Public Property TextWidth As Double Implements IeAnnotation.TextWidth
        Get
            Return lLayoutBox.Width
        End Get
        Set(value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Attached only while OverrideFormat is true; it re-lays out and reformats the text when the
    ''' private format is edited.
    ''' </summary>
    Protected Overridable Sub AngleFormat_Changed(sender As Object, e As ObjectChangedEventArgs)
        If Not IsOpen Then Throw New System.Exception("Not open for editing.")
        EntityClass.CalculateLayoutBox(Me)
        UpdateTextInternal()
    End Sub

    ''' <summary>
    ''' Runs when the panel's units or format change, or when the list's annotation scale changes;
    ''' the bounding box follows because the text location may have moved.
    ''' </summary>
    Protected Overridable Sub CadPanel_FormattingChanged(sender As Object, e As EventArgs)
        UpdateTextInternal()
        EntityClass.CalculateBoundingBox(Me)
    End Sub

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Grip indices 0 to 3 map to Center, Span0, Span1 and TextLocation. The center constrains the
    ''' other three, and those three constrain each other in both directions.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        Dim linkedGrips(3) As LinkedGrip
        linkedGrips(0) = New LinkedGrip(Me, 0, lPoints(PointType.Center))
        linkedGrips(1) = New LinkedGrip(Me, 1, lPoints(PointType.Span0))
        linkedGrips(2) = New LinkedGrip(Me, 2, lPoints(PointType.Span1))
        linkedGrips(3) = New LinkedGrip(Me, 3, lPoints(PointType.TextLocation))
        For i As Int32 = 0 To 3
            lGrips.Add(linkedGrips(i))
        Next

        'typically center constrains the others
        For i As Int32 = 1 To 3
            linkedGrips(0).ConstrainedGrips.Add(linkedGrips(i))
        Next
        linkedGrips(1).ConstrainingGrips.Add(linkedGrips(0))
        linkedGrips(2).ConstrainingGrips.Add(linkedGrips(0))
        linkedGrips(3).ConstrainingGrips.Add(linkedGrips(0))

        For i As Int32 = 1 To 3
            For j As Int32 = 1 To 3
                If i <> j Then
                    linkedGrips(i).ConstrainedGrips.Add(linkedGrips(j))
                    linkedGrips(i).ConstrainingGrips.Add(linkedGrips(j))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' After the center moves, both spans are put back at the current radius along U0 and U1. For
    ''' example, a center moved to (2,3) with radius 5 and U0 = (1,0) puts Span0 at (7,3).
    ''' Validation is off so that the span handlers do not rerun.
    ''' </summary>
    Private Sub Center_Validated(sender As Object, e As ValidatingEventArgs)
        lPoints(PointType.Span0).CausesValidation = False
        Vector2d.Assign(lPoints(PointType.Center) + Radius * U0, lPoints(PointType.Span0))
        lPoints(PointType.Span0).CausesValidation = True

        lPoints(PointType.Span1).CausesValidation = False
        Vector2d.Assign(lPoints(PointType.Center) + Radius * U1, lPoints(PointType.Span1))
        lPoints(PointType.Span1).CausesValidation = True

        SyncTextLocation(Me)
        SyncGraphicalPoints(Me)
    End Sub

    ''' <summary>
    ''' Points must exist before handlers are attached, and CreateGrips comes last because the grips
    ''' capture these point objects.
    ''' </summary>
    Private Sub Init()
        lMetaScale = 1.0

        lAngleFormat = CadPanel.AngleFormatDimensionDefault.Clone
        lTextStyle = CadPanel.TextStyleDictionary.DimensionsTextStyle

        For i As Int32 = 0 To [Enum].GetValues(GetType(PointType)).Length - 1
            lPoints(i) = New Vector2d
        Next
        lPoints(PointType.TextLocation) = New Vector2d

        ' Registers the entity-class validation for the four editable points; the handlers below
        ' add the geometry-specific reactions.
        EntityClass.AddValidationHandlers(Me, {lPoints(PointType.Center), lPoints(PointType.Span0), lPoints(PointType.Span1), lPoints(PointType.TextLocation)})

        AddHandler lPoints(PointType.Center).Validated, AddressOf Center_Validated
        AddHandler lPoints(PointType.Span0).Validating, AddressOf Span0_Validating
        AddHandler lPoints(PointType.Span1).Validating, AddressOf Span1_Validating
        AddHandler lPoints(PointType.TextLocation).Validating, AddressOf TextLocation_Validating

        CreateGrips()
    End Sub

    ''' <summary>
    ''' Lets derived types pass in their own entity class.
    ''' </summary>
    Protected Sub New(eLst As EntityList, ci As cEntity)
        MyBase.New(eLst, ci)
        Init()
    End Sub

    Public Sub New(eLst As EntityList)
        ' Looks up the shared class object for this type from the panel that owns the list.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cDimensionAngular)))
        Init()
    End Sub

    ''' <summary>
    ''' A different list can carry a different annotation scale, so the text and bounding box are
    ''' recomputed before the base handling.
    ''' </summary>
    Protected Overrides Sub OnEntityListChanged(e As EntityListChangedEventArgs)
        CadPanel_FormattingChanged(Nothing, Nothing)
        MyBase.OnEntityListChanged(e)
    End Sub

    ''' <summary>
    ''' A handle of zero means the entity has left a list. The old list comes from the event args
    ''' because EntityList may already point elsewhere.
    ''' </summary>
    Protected Overrides Sub OnHandleChanged(e As HandleChangedEventArgs)
        If Handle = 0 Then
            If e.OldHandle <> 0 Then
                RemoveHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
                RemoveHandler e.OldEntityList.AnnotationScaleChanged, AddressOf CadPanel_FormattingChanged
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If
        ElseIf e.OldHandle = 0 Then
            AddHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
            AddHandler EntityList.AnnotationScaleChanged, AddressOf CadPanel_FormattingChanged
            AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            EntityClass.CalculateLayoutBox(Me)
            SyncTextLocation(Me)
            EntityClass.CalculateBoundingBox(Me)
        End If
        MyBase.OnHandleChanged(e)
    End Sub

    ''' <summary>
    ''' Overridable hook called after a span edit changes the measurement; by default it reformats
    ''' the text.
    ''' </summary>
    Protected Overridable Sub OnMeasurementChanged(e As EventArgs)
        UpdateTextInternal()
    End Sub

    ''' <summary>
    ''' Runs when Span0 is moved. The new distance becomes the radius, its direction becomes U0, and
    ''' Span1 is pulled onto the new radius along U1. A Span0 that lands on the center is rejected.
    ''' </summary>
    Private Sub Span0_Validating(sender As Object, e As ValidatingEventArgs)
        Dim v0 As Vector2d
        Dim v1 As Vector2d
        Dim mag0 As Double
        v0 = lPoints(PointType.Span0) - lPoints(PointType.Center)
        v1 = lPoints(PointType.Span1) - lPoints(PointType.Center)
        mag0 = VectorBase.Magnitude(v0)
        ' A zero-length ray has no direction, so the edit is cancelled and the previous point is
        ' kept.
        If mag0 < v0.EPS Then
            e.Cancel = True
            Return
        End If
        Me.lRadius = mag0
        Vector2d.Assign(Vector2d.UnitVector(v0), Me.U0)
        lPoints(PointType.Span1).CausesValidation = False
        Vector2d.Assign(lPoints(PointType.Center) + U1 * lRadius, lPoints(PointType.Span1))
        lPoints(PointType.Span1).CausesValidation = True
        ' v1 still points along U1, so the angle depends only on the two directions. For example,
        ' a raw angle of 3pi/2 becomes pi/2 with the clockwise flag, -pi/2 becomes pi/2 clockwise,
        ' -3pi/2 becomes pi/2 counterclockwise, and pi/2 stays counterclockwise.
        lAngle = Vector2d.Angle(v0, v1)
        If lAngle > Math.PI Then
            lAngle = 2.0 * Math.PI - lAngle
            lExtentsCounterClockwise = False
        ElseIf lAngle < -Math.PI Then
            lAngle += 2.0 * Math.PI
            lExtentsCounterClockwise = True
        ElseIf lAngle < 0.0 Then
            lAngle = Math.Abs(lAngle)
            lExtentsCounterClockwise = False
        Else
            lExtentsCounterClockwise = True
        End If
        lMeasurement = Math.Abs(lAngle)
        OnMeasurementChanged(New EventArgs)
    End Sub

    ''' <summary>
    ''' Mirror image of Span0_Validating: here Span1 sets the radius and U1, and Span0 is pulled
    ''' onto the new radius along U0.
    ''' </summary>
    Private Sub Span1_Validating(sender As Object, e As ValidatingEventArgs)
        Dim v0 As Vector2d
        Dim v1 As Vector2d
        Dim mag1 As Double
        v0 = lPoints(PointType.Span0) - lPoints(PointType.Center)
        v1 = lPoints(PointType.Span1) - lPoints(PointType.Center)
        mag1 = VectorBase.Magnitude(v1)
        ' A Span1 that lands on the center is rejected, because U1 would be undefined.
        If mag1 < v1.EPS Then
            e.Cancel = True
            Return
        End If
        Me.lRadius = mag1
        Vector2d.Assign(Vector2d.UnitVector(v1), Me.U1)
        lPoints(PointType.Span0).CausesValidation = False
        Vector2d.Assign(lPoints(PointType.Center) + U0 * lRadius, lPoints(PointType.Span0))
        lPoints(PointType.Span0).CausesValidation = True
        ' Normalised with the same four cases as in Span0_Validating, so lAngle ends up in 0 to pi
        ' and the flag records the sense of the sweep.
        lAngle = Vector2d.Angle(v0, v1)
        If lAngle > Math.PI Then
            lAngle = 2.0 * Math.PI - lAngle
            lExtentsCounterClockwise = False
        ElseIf lAngle < -Math.PI Then
            lAngle += 2.0 * Math.PI
            lExtentsCounterClockwise = True
        ElseIf lAngle < 0.0 Then
            lAngle = Math.Abs(lAngle)
            lExtentsCounterClockwise = False
        Else
            lExtentsCounterClockwise = True
        End If
        lMeasurement = Math.Abs(lAngle)
        OnMeasurementChanged(New EventArgs)
    End Sub

    ''' <summary>
    ''' Decides whether a dragged text position is allowed, and if so resizes the dimension around
    ''' it. The cross and dot products locate the direction u relative to the two span rays.
    ''' </summary>
    Private Sub TextLocation_Validating(sender As Object, e As ValidatingEventArgs)
        Dim u As Vector2d = Vector2d.UnitVector(lPoints(PointType.TextLocation) - lPoints(PointType.Center))
        Dim crossW As Double = Vector2d.GetCross(U0, u)
        Dim crossE As Double = Vector2d.GetCross(u, U1)
        Dim dotW As Double = VectorBase.Dot(u, U0)
        Dim dotE As Double = VectorBase.Dot(u, U1)
        ' For centered text, u must lie strictly between U0 and U1 (the two cross products share a
        ' sign) and within 90 degrees of each. For outside text, the drag is rejected when the
        ' sign of crossE matches the direction flag, so for a counterclockwise dimension crossE
        ' must not be positive.
        If (TextAlignment = HorizontalAlignmentEnum.Center) AndAlso Not ((crossW * crossE > 0.0) AndAlso (dotW > 0.0) AndAlso (dotE > 0.0)) _
        OrElse ((TextAlignment <> HorizontalAlignmentEnum.Center) AndAlso (lExtentsCounterClockwise = (crossE > 0.0))) _
        Then
            e.Cancel = True
        Else
            ' Once the drag is accepted, the text distance becomes the radius and both spans move
            ' to it. For example, text dropped 8 units from the center puts Span0 at center + 8 *
            ' U0.
            Vector2d.Assign(u, Ut)
            lRadius = Vector2d.Distance(Center, TextLocation)
            lPoints(PointType.Span0).CausesValidation = False
            Vector2d.Assign(lRadius * U0 + lPoints(PointType.Center), lPoints(PointType.Span0))
            lPoints(PointType.Span0).CausesValidation = True
            lPoints(PointType.Span1).CausesValidation = False
            Vector2d.Assign(lRadius * U1 + lPoints(PointType.Center), lPoints(PointType.Span1))
            lPoints(PointType.Span1).CausesValidation = True

            ' The text point itself is left where it was dropped; only the box and the derived
            ' linework are rebuilt.
            EntityClass.CalculateLayoutBox(Me)
            SyncGraphicalPoints(Me)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the referenced text style finishes an edit; the font may have changed size, so
    ''' layout, placement and bounds are all redone.
    ''' </summary>
    Protected Overridable Sub TextStyle_Closed(sender As Object, e As ObjectChangedEventArgs)
        EntityClass.CalculateLayoutBox(Me)
        SyncTextLocation(Me)
        EntityClass.CalculateBoundingBox(Me)
    End Sub

    ''' <summary>
    ''' Order matters: the text is formatted first, then the box is measured, then the text is
    ''' placed using the box width, and then the linework is rebuilt around the placed text.
    ''' </summary>
    Protected Overridable Sub UpdateTextInternal()
        Dim f As AngleFormat
        If lOverrideFormat Then
            f = lAngleFormat
        Else
            f = CadPanel.AngleFormatDimensionDefault
        End If
        lTextRenderer.Text = lText.Replace("<>", f.GetFormattedString(lMeasurement, CadPanel.RadianUnits))
        EntityClass.CalculateLayoutBox(Me)
        SyncTextLocation(Me)
        SyncGraphicalPoints(Me)
    End Sub

    ''' <summary>
    ''' Each value indexes lPoints. The first four are grip-editable, and the remaining six are
    ''' derived ends of the extension lines.
    ''' </summary>
    Public Enum PointType
        TextLocation 'points(0) is the location relative the center of the text, aligned left, center or right 
        Center
        Span0
        Span1
        Extent0Offset
        Extent1Offset
        Span0ExtendedRadial
        Span1ExtendedRadial
        Span0ExtendedTangential
        Span1ExtendedTangential
    End Enum

    ''' <summary>
    ''' Builds one of the five straight segments that are drawn, hit tested and snapped, as listed
    ''' in lSegmentTypes. The Center case is a short stub from the center along U1; any other index
    ''' throws.
    ''' </summary>
    Public Shared Function GetSegment(dm As eDimensionAngular, index As PointType) As LineSegment
        Select Case index
            Case PointType.Center
                Return New LineSegment(dm.lPoints(PointType.Center), dm.lPoints(PointType.Center) + dm.U1 * dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Gap) * Extension)
            Case PointType.Extent0Offset
                Return New LineSegment(dm.lPoints(PointType.Extent0Offset), dm.lPoints(PointType.Span0ExtendedRadial))
            Case PointType.Extent1Offset
                Return New LineSegment(dm.lPoints(PointType.Extent1Offset), dm.lPoints(PointType.Span1ExtendedRadial))
            Case PointType.Span0ExtendedTangential
                Return New LineSegment(dm.lPoints(PointType.Span0), dm.lPoints(PointType.Span0ExtendedTangential))
            Case PointType.Span1ExtendedTangential
                Return New LineSegment(dm.lPoints(PointType.Span1), dm.lPoints(PointType.Span1ExtendedTangential))
        End Select
        Throw New Exception("Not defined for " + index.ToString)
    End Function

    ''' <summary>
    ''' Rebuilds the extension-line points and the arc angles from the center, spans, U0, U1 and the
    ''' radius. tb is a gap length and e an extension length, both scaled by the annotation scale
    ''' and the meta scale.
    ''' </summary>
    Protected Shared Sub SyncGraphicalPoints(dm As eDimensionAngular)
        Dim dist As Double
        Dim tb As Double = dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Gap)
        Dim e As Double = dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Extension)
        dist = Vector2d.Distance(dm.lPoints(PointType.Center), dm.lPoints(PointType.Span0))
        ' A ray longer than e + tb starts its extension line tb out from the center; otherwise it
        ' starts e short of the span. For example, with tb = 0.3 and e = 0.5, a radius of 2 starts
        ' at 0.3, while a radius of 0.6 starts at 0.1.
        If dist > e + tb Then
            Vector2d.Assign(dm.lPoints(PointType.Center) + tb * dm.U0, dm.lPoints(PointType.Extent0Offset))
        Else
            Vector2d.Assign(dm.lPoints(PointType.Span0) - e * dm.U0, dm.lPoints(PointType.Extent0Offset))
        End If
        dist = Vector2d.Distance(dm.lPoints(PointType.Center), dm.lPoints(PointType.Span1))
        If dist > e + tb Then
            Vector2d.Assign(dm.lPoints(PointType.Center) + tb * dm.U1, dm.lPoints(PointType.Extent1Offset))
        Else
            Vector2d.Assign(dm.lPoints(PointType.Span1) - e * dm.U1, dm.lPoints(PointType.Extent1Offset))
        End If

        ' The radial extensions overshoot each span point by e.
        Vector2d.Assign(dm.lPoints(PointType.Span0) + e * dm.U0, dm.lPoints(PointType.Span0ExtendedRadial))
        Vector2d.Assign(dm.lPoints(PointType.Span1) + e * dm.U1, dm.lPoints(PointType.Span1ExtendedRadial))

        dm.lStartAngle = Vector2d.Angle(dm.U0)
        dm.lSweepAngle = Vector2d.Angle(dm.U0, dm.U1)

        ' From here on, e is an angle: the extension length divided by the radius, or zero when
        ' the arrow style suppresses extensions. For example, 0.5 / 2 gives 0.25 rad.
        If eDimensionLinear.SuppressExtensionLine(dm.ArrowStyle) Then
            e = 0.0
        Else
            e /= dm.Radius
        End If
        tb = 0.6 * dm.lLayoutBox.Width / dm.Radius
        ' The branches are chosen by text alignment and direction. Centered text extends the arc
        ' by e past both spans, away from the interior. For outside text, Span1ExtendedTangential
        ' is set to the text location so that the tangential line reaches the text.
        If (dm.lTextAlignment = HorizontalAlignmentEnum.Left) AndAlso dm.ExtentsCounterClockwise Then
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span0), dm.Center, -e), dm.lPoints(PointType.Span0ExtendedTangential))
            Vector2d.Assign(dm.lPoints(PointType.TextLocation), dm.lPoints(PointType.Span1ExtendedTangential))

        ElseIf (dm.lTextAlignment = HorizontalAlignmentEnum.Left) AndAlso Not dm.ExtentsCounterClockwise Then
            Vector2d.Assign(dm.lPoints(PointType.TextLocation), dm.lPoints(PointType.Span1ExtendedTangential))
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span1), dm.Center, -e), dm.lPoints(PointType.Span1ExtendedTangential))

        ElseIf (dm.lTextAlignment = HorizontalAlignmentEnum.Right) AndAlso dm.ExtentsCounterClockwise Then
            Vector2d.Assign(dm.lPoints(PointType.TextLocation), dm.lPoints(PointType.Span1ExtendedTangential))
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span1), dm.Center, e), dm.lPoints(PointType.Span1ExtendedTangential))

        ElseIf (dm.lTextAlignment = HorizontalAlignmentEnum.Right) AndAlso Not dm.ExtentsCounterClockwise Then
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span0), dm.Center, e), dm.lPoints(PointType.Span0ExtendedTangential))
            Vector2d.Assign(dm.lPoints(PointType.TextLocation), dm.lPoints(PointType.Span1ExtendedTangential))

        ElseIf (dm.lTextAlignment = HorizontalAlignmentEnum.Center) AndAlso dm.ExtentsCounterClockwise Then
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span0), dm.Center, -e), dm.lPoints(PointType.Span0ExtendedTangential))
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span1), dm.Center, e), dm.lPoints(PointType.Span1ExtendedTangential))

        ElseIf (dm.lTextAlignment = HorizontalAlignmentEnum.Center) AndAlso Not dm.ExtentsCounterClockwise Then
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span0), dm.Center, e), dm.lPoints(PointType.Span0ExtendedTangential))
            Vector2d.Assign(Vector2d.GetRotated(dm.lPoints(PointType.Span1), dm.Center, -e), dm.lPoints(PointType.Span1ExtendedTangential))
        End If
    End Sub

    ''' <summary>
    ''' Places the text and sets its alignment. sign is +1 for a counterclockwise dimension, so
    ''' rotations follow the sweep from Span0 towards Span1.
    ''' </summary>
    Protected Shared Sub SyncTextLocation(dm As eDimensionAngular)
        Dim sign As Int32 = -1
        If dm.ExtentsCounterClockwise Then
            sign = 1
        End If
        dm.lPoints(PointType.TextLocation).CausesValidation = False
        ' Text goes at the mid-angle when 90 percent of the arc length exceeds the text width. For
        ' example, an angle of pi/2 at radius 4 gives about 5.65, so a width of 3 is centered at
        ' Span0 rotated by pi/4, while a width of 6 goes outside.
        If dm.lAngle * dm.Radius * 0.9 > dm.lLayoutBox.Width Then
            Vector2d.Assign(Vector2d.GetRotated(dm.Span0, dm.Center, sign * dm.lAngle / 2), dm.lPoints(PointType.TextLocation))
            dm.lTextAlignment = HorizontalAlignmentEnum.Center
        Else
            If dm.ExtentsCounterClockwise Then
                dm.lTextAlignment = HorizontalAlignmentEnum.Left
            Else
                dm.lTextAlignment = HorizontalAlignmentEnum.Right
            End If
            ' Outside text sits past Span1, rotated by an arc length of Extension times the
            ' annotation and meta scales, converted to an angle through the radius.
            Vector2d.Assign(Vector2d.GetRotated(dm.Span1, dm.Center,
            sign * Extension * dm.EntityList.AnnotationScale * dm.lMetaScale / dm.Radius), dm.lPoints(PointType.TextLocation))
        End If

        ' Ut follows the new text direction, and the box is re-laid out because both the alignment
        ' and the rotation may have changed since the width used above was measured.
        Vector2d.Assign(Vector2d.UnitVector(dm.lPoints(PointType.TextLocation) - dm.lPoints(PointType.Center)), dm.Ut)
        dm.lPoints(PointType.TextLocation).CausesValidation = True
        dm.EntityClass.CalculateLayoutBox(dm)
    End Sub

    ''' <summary>
    ''' Class-level behaviour shared by angular dimensions on a panel. The lPCS fields are scratch
    ''' values filled while drawing the arc in screen coordinates.
    ''' </summary>
    Public Class cDimensionAngular
        Inherits eEntity.cEntity
        Implements IcEditAnnotation, IcAssignPartialHomogeneous

        Protected lPCSAngle, lPCSAngle0, lPCSAngle1 As Single
        Protected lPCSBox As RectangleF
        Protected lPCSFont As Font
        Protected lPCSCenter As PointF
        ''' <summary>
        ''' The straight segments handled by GetSegment; the arc is handled separately in each
        ''' routine.
        ''' </summary>
        Protected lSegmentTypes() As PointType = {PointType.Center,
                                                  PointType.Extent0Offset,
                                                  PointType.Extent1Offset,
                                                  PointType.Span0ExtendedTangential,
                                                  PointType.Span1ExtendedTangential}

        ''' <summary>
        ''' ArrowStyleDifferent comes before ArrowStyle1, which matters whenever the values are
        ''' applied in list order through the setters.
        ''' </summary>
        Protected lIOPropertyNames() As String = {"MetaScale",
        "ArrowStyle",
        "ArrowStyleDifferent",
        "ArrowStyle1",
        "ArrowScale",
        "Center",
        "Span0",
        "Span1",
        "Text",
        "TextStyle",
        "Mask",
        "OverrideFormat"}

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Annotation
            End Get
        End Property

        Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
            Get
                ' Fetched from the panel on first use and then cached.
                If lDoubleClickTransactor Is Nothing Then
                    lDoubleClickTransactor = CadPanel.GetCommandTransactor("EditAnnotation")
                End If
                Return lDoubleClickTransactor
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorDimensionAngular(CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eDimensionAngular)
            End Get
        End Property

        Public Overrides ReadOnly Property LayerForNewItem As Layer
            Get
                Return CadPanel.LayerDictionary.DimensionsLayer
            End Get
        End Property

        ''' <summary>
        ''' Copies the full state field by field, with validation off on the points so that no
        ''' handler reshapes the copy. Text and OverrideFormat go through their setters, so the
        ''' destination must be open.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            Dim s, d As eDimensionAngular
            d = DirectCast(dest, eDimensionAngular)
            s = DirectCast(source, eDimensionAngular)

            'points
            For Each pt As PointType In [Enum].GetValues(GetType(PointType))
                d.lPoints(pt).CausesValidation = False
                Vector2d.Assign(s.lPoints(pt), d.lPoints(pt))
                d.lPoints(pt).CausesValidation = True
            Next

            d.lAngle = s.lAngle

            d.lMask = s.lMask
            d.lArrowStyle = s.lArrowStyle
            d.lArrowStyle1 = s.lArrowStyle1
            d.lArrowStyleDifferent = s.lArrowStyleDifferent
            d.lArrowScale = s.lArrowScale

            d.lBoundingBox.SetValues(s.lBoundingBox)
            d.lExtentsCounterClockwise = s.lExtentsCounterClockwise
            Box.Assign(s.lLayoutBox, d.lLayoutBox)

            d.lMeasurement = s.lMeasurement
            d.lRadius = s.lRadius

            d.Text = s.lText
            MainClassLibrary.TextRenderer.Match(s.lTextRenderer, d.lTextRenderer)
            d.lTextAlignment = s.lTextAlignment
            d.lTextStyle = s.lTextStyle

            Vector2d.Assign(s.U0, d.U0)
            Vector2d.Assign(s.U1, d.U1)
            Vector2d.Assign(s.Ut, d.Ut)

            d.lStartAngle = s.lStartAngle
            d.lSweepAngle = s.lSweepAngle

            d.lMetaScale = s.lMetaScale
            ' The setter attaches the format handler when needed, and the source's format settings
            ' are then copied over.
            d.OverrideFormat = s.lOverrideFormat
            If d.lOverrideFormat Then
                TormeVex.AngleFormat.Match(s.lAngleFormat, d.lAngleFormat)
            End If

        End Sub

        ''' <summary>
        ''' Copies only the style-related settings, opening the destination if it is closed and
        ''' restoring its closed state afterwards. ArrowStyleDifferent is set before ArrowStyle1 so
        ''' that the latter is not ignored.
        ''' </summary>
        Protected Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim o As Boolean
            o = dest.IsOpen
            If Not o Then dest.Open()
            Dim s As eDimensionAngular = DirectCast(source, eDimensionAngular)
            Dim d As eDimensionAngular = DirectCast(dest, eDimensionAngular)
            d.TextStyle = s.TextStyle
            d.ArrowStyle = s.ArrowStyle
            d.ArrowStyleDifferent = s.ArrowStyleDifferent
            d.ArrowStyle1 = s.ArrowStyle1
            d.ArrowScale = s.ArrowScale

            d.OverrideFormat = s.lOverrideFormat
            If d.lOverrideFormat Then
                TormeVex.AngleFormat.Match(s.lAngleFormat, d.lAngleFormat)
            End If
            If Not o Then dest.Close()
        End Sub

        ''' <summary>
        ''' Extents cover all ten points, derived points and text location included, but not the
        ''' corners of the layout box.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            BoundingBox.CalculateExtents(e.BoundingBox, dm.lPoints)
        End Sub

        ''' <summary>
        ''' Measures the rendered text and sets the rotated layout box and FlipText. Centered text
        ''' sits above its anchor, and outside text is centered vertically on it, with a horizontal
        ''' side that depends on the FlipText value from the previous layout.
        ''' </summary>
        Public Overridable Sub CalculateLayoutBox(dm As eDimensionAngular)
            Dim dx, dy, rotation As Double
            Dim overrun As Boolean
            Dim location As Vector2d
            Dim textAlign As Alignment
            Dim textFont As Font = dm.TextStyle.GetFont(dm.EntityList.AnnotationScale * dm.lMetaScale)
            textAlign = New Alignment
            overrun = True

            Select Case dm.TextAlignment
                Case HorizontalAlignmentEnum.Center
                    textAlign.H = HorizontalAlignmentEnum.Center
                    textAlign.V = VerticalAlignmentEnum.Bottom
                    overrun = False
                Case HorizontalAlignmentEnum.Left
                    If dm.FlipText Then textAlign.H = HorizontalAlignmentEnum.Left Else textAlign.H = HorizontalAlignmentEnum.Right
                    textAlign.V = VerticalAlignmentEnum.Center
                Case HorizontalAlignmentEnum.Right
                    If dm.FlipText Then textAlign.H = HorizontalAlignmentEnum.Right Else textAlign.H = HorizontalAlignmentEnum.Left
                    textAlign.V = VerticalAlignmentEnum.Center
            End Select
            overrun = False
            Dim size As SizeF = MainClassLibrary.TextRenderer.Layout(dm.lTextRenderer, CadPanel.Graphics, textFont, 0.0F,
                                             textAlign, overrun, overrun)

            ' Both dimensions are kept at least one font size, and a half-font pad is added to the
            ' width unless the layout reports an overrun.
            size.Width = Math.Max(size.Width, textFont.Size)
            size.Height = Math.Max(size.Height, textFont.Size)
            If Not overrun Then size.Width += 0.5 * textFont.Size
            dx = dm.TextLocation(0)
            dy = dm.TextLocation(1)
            ' Shifts the anchor to the box's corner. Centered text moves left by half the width,
            ' Left text by the full width and down by half the height, and Right text only down.
            Select Case dm.TextAlignment
                Case HorizontalAlignmentEnum.Center
                    dx -= size.Width / 2
                Case HorizontalAlignmentEnum.Left
                    dx -= size.Width
                    dy -= size.Height / 2
                Case HorizontalAlignmentEnum.Right
                    dy -= size.Height / 2
            End Select
            location = New Vector2d(dx, dy)

            ' Rotating by the angle of Ut minus 90 degrees turns the box's up axis along Ut. For
            ' example, Ut = (0,1) gives no rotation.
            rotation = Vector2d.Angle(dm.Ut) - 0.5 * Math.PI
            Vector2d.Rotate(location, dm.TextLocation, rotation)
            dm.LayoutBox.SetValues(location, size.Width, size.Height, rotation)

            Dim flip As Boolean

            ' Detects text that would read upside down and turns it 180 degrees about its center.
            ' For example, Ut = (1,0) flips; Ut = (-0.6,-0.8) flips because 0.54 < 0.8; Ut =
            ' (-0.8,-0.6) does not flip because 0.72 >= 0.6.
            Dim v = dm.Ut
            If v(0) > 0.0 Then
                If v(1) <= 0.1 Then
                    flip = True
                End If
            Else
                If (v(1) < 0.0) AndAlso (-v(0) * 0.9 < -v(1)) Then
                    flip = True
                End If
            End If
            If flip Then
                Box.Rotate(dm.LayoutBox, dm.LayoutBox.GetCenter, Math.PI)
                dm.FlipText = True
            Else
                dm.FlipText = False
            End If
        End Sub

        ''' <summary>
        ''' The mask pass is drawn first when Mask is on, then the text (unless it is empty or being
        ''' edited), and finally the real linework on top.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            If dm.lMask Then DrawLinework(dm, args, True)
            If (dm.lText <> "") AndAlso Not dm.lIsEditing Then
                TormeVex.TextStyle.DrawText(CType(e, IeAnnotation), args, dm.lTextRenderer.Alignment)
            End If
            DrawLinework(dm, args, False)
        End Sub

        ''' <summary>
        ''' Draws the arc, the five segments and the two arrowheads. Closed arrowheads are excluded
        ''' from the clip region so that lines do not show through them.
        ''' </summary>
        Private Sub DrawLinework(dm As eDimensionAngular, args As DrawArgs, isMask As Boolean)
            Dim linePen As Pen
            Dim b As SolidBrush
            Dim g As GraphicsPath
            Dim gState As GraphicsState
            Dim arrowSize As Double
            Dim point0, point1 As Vector2d
            Dim sign As Int32
            If isMask Then
                linePen = DrawArgs.GetMaskPen(dm.CadPanel, args)
                b = DrawArgs.GetMaskBrush(dm.CadPanel, args)
            Else
                linePen = CType(args.LinePen.Clone, Pen)
                b = CType(args.FillBrush.Clone, SolidBrush)
            End If
            ' Arrowhead size follows the annotation scale, the meta scale and the entity's
            ' ArrowScale.
            arrowSize = CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale,
                                                dm.ArrowScale)

            sign = 1
            If dm.ExtentsCounterClockwise Then
                sign = -1
            End If
            ' Each arrow tail is its span point rotated back along the arc by one percent of the
            ' measured angle, which gives each arrowhead its direction; the sign is opposite to
            ' the one used in SyncTextLocation.
            point0 = Vector2d.GetRotated(dm.Span0, dm.Center, sign * -0.01 * dm.Angle)
            point1 = Vector2d.GetRotated(dm.Span1, dm.Center, sign * 0.01 * dm.Angle)

            gState = args.Graphics.Save
            g = New GraphicsPath
            ' Or rather than OrElse, so both arrowheads are always added to the path before the
            ' clip is decided.
            If AnnotationStyle.AddToPathIfClosed(g, args.TransformPCS,
            dm.ArrowStyle, arrowSize, point0, dm.Span0) Or
            AnnotationStyle.AddToPathIfClosed(g, args.TransformPCS,
            dm.ArrowStyle1, arrowSize, point1, dm.Span1) Then
                args.Graphics.SetClip(g, CombineMode.Exclude)
            End If
            Dim lineseg As LineSegment
            For Each lt In lSegmentTypes
                lineseg = eDimensionAngular.GetSegment(dm, lt)
                args.Graphics.DrawLine(linePen, args.TransformPCS.ToPCS(lineseg.Point0), args.TransformPCS.ToPCS(lineseg.Point1))
            Next
            ' The arc is drawn only if its on-screen length exceeds 4.
            If args.TransformPCS.ToPCS(dm.lRadius) * Math.Abs(dm.lSweepAngle) > 4.0 Then
                args.TransformPCS.ToPCS(dm.Center, dm.Radius, dm.lStartAngle, dm.lSweepAngle, Me.lPCSBox, Me.lPCSAngle0, Me.lPCSAngle1)
                args.Graphics.DrawArc(linePen, Me.lPCSBox, Me.lPCSAngle0, Me.lPCSAngle1)
            End If
            ' The clip is removed before the arrowheads are drawn so that they themselves are not
            ' excluded.
            args.Graphics.Restore(gState)

            AnnotationStyle.DrawArrowHead(args.Graphics, args.TransformPCS, linePen, b,
                                                            dm.ArrowStyle, arrowSize, point0, dm.Span0)
            AnnotationStyle.DrawArrowHead(args.Graphics, args.TransformPCS, linePen, b,
                                                            dm.ArrowStyle1, arrowSize, point1, dm.Span1)
            g.Dispose()
            ' Only the cloned pen and brush belong to this routine; the mask ones come from
            ' DrawArgs.
            If Not isMask Then
                linePen.Dispose()
                b.Dispose()
            End If

        End Sub

        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eDimensionAngular(eLst)
        End Function

        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "DimensionAngular")
        End Sub

        Protected Sub New(cp As CadPanel, name As String)
            MyBase.New(cp, name)
        End Sub

        ''' <summary>
        ''' Goes through the Text setter, which requires the entity to be open and reformats the
        ''' text.
        ''' </summary>
        Protected Overrides Sub ReplaceTextInternal(args As FindTextArgsCollection.FindTextArgs)
            Dim dm As IeAnnotation = CType(args.Entity, IeAnnotation)
            dm.Text = args.NewText
        End Sub

        Protected Overrides Function RequestMatchesInternal(e As IeEntity, c As FindTextArgsCollection) As Boolean
            Dim dm As IeAnnotation = CType(e, IeAnnotation)
            Return c.TryMatch(dm.Text, e, Nothing, "Text")
        End Function

        ''' <summary>
        ''' Pick-line test: a hit on any straight segment or on the text box counts, as does a
        ''' crossing of the full circle at a point strictly between the two span rays.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            Dim result As IntersectionResult
            Dim intersections() As Vector2d
            Dim lseg As LineSegment
            Dim crossW, crossE As Double
            Dim uv As Vector2d
            Dim segmentHit As Vector2d
            Dim boxHits As MainClassLibrary.List(Of Vector2d)

            For Each lt In lSegmentTypes
                lseg = eDimensionAngular.GetSegment(dm, lt)
                segmentHit = Nothing
                If Vector2d.Intersection(point0, point1, OnSegmentOptionEnum.IncludingEnds, lseg.Point0, lseg.Point1, OnSegmentOptionEnum.IncludingEnds, segmentHit, 0.000001) Then
                    Return True
                End If
            Next

            boxHits = Nothing
            If Box.Intersects(dm.LayoutBox, point0, point1, boxHits, 0.000001, False) Then Return True

            intersections = Nothing
            result = Vector2d.Intersection(point0, point1, dm.Center, dm.Radius, OnSegmentOptionEnum.IncludingEnds, intersections, 0.000001)
            If result = IntersectionResult.Point Then
                For Each pnt In intersections
                    uv = pnt - dm.Center
                    uv = Vector2d.UnitVector(uv)
                    crossW = Vector2d.GetCross(dm.U0, uv)
                    crossE = Vector2d.GetCross(uv, dm.U1)
                    ' crossW and crossE share a sign only when uv lies between U0 and U1.
                    If crossW * crossE > 0.0 Then Return True
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' In crossing mode, the text box, any segment or an arc point inside the box selects. In
        ''' window mode, the text box and every straight segment must lie fully inside.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            Dim lseg As LineSegment

            If crossing Then
                If Box.Contains(b, dm.LayoutBox, True) Then Return True
                For Each lt In lSegmentTypes
                    lseg = eDimensionAngular.GetSegment(dm, lt)
                    If Box.Contains(b, True, New Vector2d() {lseg.Point0, lseg.Point1}) Then Return True
                Next
                Dim intersections As New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
                If Box.Intersects(b, dm.Center, dm.Radius, intersections, 0.000001, False) Then
                    For Each v In intersections
                        Dim arcPoint As Vector2d = Nothing
                        If Vector2d.OnArc(v, dm.Center, dm.lRadius, dm.lStartAngle, dm.lSweepAngle, False, arcPoint, 0.000001, 0.000001) Then Return True
                    Next
                End If
                Return False
            Else
                If Box.Contains(b, dm.LayoutBox, False) Then
                    For Each lt In lSegmentTypes
                        lseg = eDimensionAngular.GetSegment(dm, lt)
                        If Not Box.Contains(b, False, New Vector2d() {lseg.Point0, lseg.Point1}) Then Return False
                    Next
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Point-and-radius test against the text box, then the segments, then the arc within the
        ''' given radius.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            Dim lseg As LineSegment
            If Box.Contains(dm.LayoutBox, point, True) Then Return True
            For Each lt In lSegmentTypes
                lseg = eDimensionAngular.GetSegment(dm, lt)
                If Vector2d.OnSegment(point, lseg.Point0, lseg.Point1, radius) Then Return True
            Next
            Return Vector2d.OnArc(point, dm.Center, dm.lRadius, dm.lStartAngle, dm.lSweepAngle, False, Nothing, radius, 0.000001)
        End Function

        ''' <summary>
        ''' No snaps while the entity is open. The first segment within the pick radius is used;
        ''' failing that the arc is tried, and ptype and lseg then keep the last segment examined by
        ''' the loop.
        ''' </summary>
        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            If e.IsOpen Then Return False
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            Dim point As Vector2d

            Dim onSegment As Boolean
            Dim pointOnSegment As Vector2d = Nothing
            Dim intersections() As Vector2d = Nothing

            Dim lseg As New LineSegment
            Dim ptype As PointType
            For Each ptype In lSegmentTypes
                lseg = eDimensionAngular.GetSegment(dm, ptype)
                onSegment = Vector2d.OnSegment(sc.PointToConstrain, lseg.Point0, lseg.Point1, pointOnSegment, sc.PickRadius)
                If onSegment Then Exit For
            Next
            If Not onSegment Then
                onSegment = Vector2d.OnArc(sc.PointToConstrain, dm.Center, dm.Radius, dm.lStartAngle, dm.lSweepAngle, False, pointOnSegment, sc.PickRadius, 0.000001)
            End If

            ' True is returned whenever the cursor is on the dimension, even if no snap flag adds
            ' a snap set.
            If Not onSegment Then Return False

            Dim snap_Renamed As SnapFlagsEnum
            For Each snap_Renamed In sc.FlagsList
                point = sc.PointToConstrain.Clone
                Select Case snap_Renamed
                    Case SnapFlagsEnum.Center
                    Case SnapFlagsEnum.EndPoint
                        ' The Center stub snaps its end to the center point itself, and other
                        ' segments snap to whichever end is closer.
                        If (ptype = PointType.Center) OrElse (ptype = PointType.Span0) Then
                            Vector2d.Assign(lseg.Point0, point)
                        Else
                            Vector2d.Assign(Vector2d.Closest(point, New Vector2d() {lseg.Point0, lseg.Point1}), point)
                        End If
                        sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))

                    Case SnapFlagsEnum.Insertion
                    Case SnapFlagsEnum.Midpoint
                        ' The center stub is excluded from the midpoint, nearest, perpendicular
                        ' and intersection snaps.
                        If (ptype <> PointType.Center) AndAlso (ptype <> PointType.Span0) Then
                            Vector2d.Assign(Vector2d.InterpolatedPoint(lseg.Point0, lseg.Point1, 0.5), point)
                            sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                        End If

                    Case SnapFlagsEnum.Nearest
                        If (ptype <> PointType.Center) AndAlso (ptype <> PointType.Span0) Then
                            Vector2d.Assign(pointOnSegment, point)
                            sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                        End If

                    Case SnapFlagsEnum.Perpendicular
                        If sc.BasePoint IsNot Nothing AndAlso (ptype <> PointType.Center) AndAlso (ptype <> PointType.Span0) Then
                            point = Vector2d.Nearest(sc.BasePoint, lseg.Point0, lseg.Point1, OnSegmentOptionEnum.Extend)
                            ' A perpendicular foot that coincides with the base point gives no
                            ' snap.
                            If Not VectorBase.Eq(point, sc.BasePoint, 0.0) Then sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                        End If

                    Case SnapFlagsEnum.Intersection
                        If (ptype <> PointType.Center) AndAlso (ptype <> PointType.Span0) Then
                            ' The first pick records this segment as an extended line; a later
                            ' pick intersects it with the stored arc, circle or line and snaps to
                            ' the intersection closest to the cursor.
                            Select Case sc.IntersectionArgs.SegmentType
                                Case IntersectionArgs.SegmentTypeEnum.None
                                    sc.IntersectionArgs.SetLineArgs(sc, dm, pointOnSegment, lseg.Point0, lseg.Point1, OnSegmentOptionEnum.Extend)
                                Case IntersectionArgs.SegmentTypeEnum.Arc
                                    Dim result As IntersectionResult
                                    result = Vector2d.Intersection(lseg.Point0, lseg.Point1, OnSegmentOptionEnum.Extend,
                                                      sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                      sc.IntersectionArgs.StartAngle,
                                                      sc.IntersectionArgs.SweepAngle,
                                                      sc.IntersectionArgs.OnSegmentOption, intersections, 0.000001, 0.000001)
                                    If result = IntersectionResult.Point Then
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersections), point)
                                        sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                                    End If
                                Case IntersectionArgs.SegmentTypeEnum.Circle
                                    If Vector2d.Intersection(lseg.Point0, lseg.Point1, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, intersections, 0.000001) = IntersectionResult.Point Then
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersections), point)
                                        sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                                    End If
                                Case IntersectionArgs.SegmentTypeEnum.Line
                                    If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1,
                                                            sc.IntersectionArgs.OnSegmentOption,
                                                            lseg.Point0, lseg.Point1, OnSegmentOptionEnum.Extend, point, 0.000001) = IntersectionResult.Point Then
                                        sc.SnapSets.Add(New SnapSet(sc, snap_Renamed, point, dm))
                                    End If
                            End Select
                        End If

                    Case SnapFlagsEnum.Quadrant
                    Case SnapFlagsEnum.ExtendedIntersection
                    Case Else
                End Select
            Next

            Return True
        End Function

        Public Overridable ReadOnly Property CanEditMultiple As Boolean Implements IcEditAnnotation.CanEditMultiple
            Get
                Return True
            End Get
        End Property

        Public Overridable Function GetInternalAnnotationEditor(entities As ReadOnlyList(Of eEntity), t As tEditAnnotation) As tEditAnnotation.InternalAnnotationEditor Implements IcEditAnnotation.GetInternalAnnotationEditor
            Return New InternalAnnotationEditorText(t)
        End Function

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        ''' <summary>
        ''' Angle-format property paths written pipe-separated, and only when the override is on.
        ''' </summary>
        Private Shared ioProps() As String = {"AngleFormat.UnitsType", "AngleFormat.Precision", "AngleFormat.ShowUnits"}

        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            ' Records the text style by its string form so that the referenced style can be
            ' resolved with the entity.
            dependencyList.AddDependency(DependencyType.TextStyleRef, dm.TextStyle.ToString)
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Select Case fileVersion
                Case Is < New Version(1, 0, 1, 0)
                    If fileVersion.Revision < 20 Then
                        Return ReadClassSpecificData_1_0_0_19(e, rdr, fileVersion, ioContext, errorLog)
                    Else
                        Return ReadClassSpecificData_1_0_0_20(e, rdr, fileVersion, ioContext, errorLog)
                    End If
                Case Else
                    Return ReadClassSpecificData_1_0_0_20(e, rdr, fileVersion, ioContext, errorLog)
            End Select
        End Function

        Private Function ReadClassSpecificData_1_0_0_20(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            If dm.lOverrideFormat Then ReadPropertyValues(rdr, dm, ioProps, "|"c)
            Return True
        End Function

        Private Overloads Function ReadClassSpecificData_1_0_0_19(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            If dm.lOverrideFormat Then
                If fileVersion >= New Version(1, 0, 0, 18) Then
                    rdr.ReadUntilTag("<<Begin format overrides")
                    Dim ln As String = rdr.ReadLine
                    Do Until ln = ">>End format overrides"
                        SetPropertyValue(dm, ln)
                        ln = rdr.ReadLine
                    Loop
                Else
                    SetPropertyValue(dm, rdr.ReadBlankLines.Replace("vbLf", vbLf))
                    SetPropertyValue(dm, rdr.ReadBlankLines.Replace("vbLf", vbLf))
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Writes the format overrides only when OverrideFormat is on, matching the condition
        ''' checked on reading.
        ''' </summary>
        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As TextWriter, ioContext As IOContextEnum)
            Dim dm As eDimensionAngular = CType(e, eDimensionAngular)
            If dm.lOverrideFormat Then
                WritePropertyValues(tw, dm, ioProps, "|"c)
            End If
        End Sub

        ''' <summary>
        ''' Reflects the three defining points into the child and inverts the direction flag,
        ''' because a reflection reverses the sweep. The radius needs no change, since reflection
        ''' preserves distances.
        ''' </summary>
        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
            Dim s As eDimensionAngular = DirectCast(parent, eDimensionAngular)
            Dim dm As eDimensionAngular = DirectCast(child, eDimensionAngular)
            Dim pointTypes() As PointType = {PointType.Center, PointType.Span0, PointType.Span1}
            For Each pt In pointTypes
                dm.lPoints(pt).CausesValidation = False
                Vector2d.Assign(Vector2d.GetMirrored(s.lPoints(pt), point0, point1), dm.lPoints(pt))
                dm.lPoints(pt).CausesValidation = True
            Next
            dm.ExtentsCounterClockwise = Not s.ExtentsCounterClockwise

            ' U0 and U1 are rebuilt from the moved points before the text and linework are
            ' resynced, because both sync helpers read them.
            Vector2d.Assign(Vector2d.UnitVector(dm.Span0 - dm.Center), dm.U0)
            Vector2d.Assign(Vector2d.UnitVector(dm.Span1 - dm.Center), dm.U1)

            SyncTextLocation(dm)
            SyncGraphicalPoints(dm)
        End Sub

        ''' <summary>
        ''' Rotates the three defining points; the sweep sense is unchanged, so only the directions
        ''' and the derived points are redone.
        ''' </summary>
        Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)
            Dim s As eDimensionAngular = DirectCast(parent, eDimensionAngular)
            Dim dm As eDimensionAngular = DirectCast(child, eDimensionAngular)
            Dim pointTypes() As PointType = {PointType.Center, PointType.Span0, PointType.Span1}
            For Each pt In pointTypes
                dm.lPoints(pt).CausesValidation = False
                Vector2d.Assign(Vector2d.GetRotated(s.lPoints(pt), centerPoint, angle), dm.lPoints(pt))
                dm.lPoints(pt).CausesValidation = True
            Next

            Vector2d.Assign(Vector2d.UnitVector(dm.Span0 - dm.Center), dm.U0)
            Vector2d.Assign(Vector2d.UnitVector(dm.Span1 - dm.Center), dm.U1)

            SyncTextLocation(dm)
            SyncGraphicalPoints(dm)
        End Sub

        ''' <summary>
        ''' Scales the three defining points and the radius together; a uniform scale about a base
        ''' point keeps U0 and U1, so only the derived points are resynced.
        ''' </summary>
        Public Overrides Sub Scale(parent As IeEntity, child As IeEntity, basePoint As Vector2d, scaleFactor As Double)
            Dim s As eDimensionAngular = DirectCast(parent, eDimensionAngular)
            Dim dm As eDimensionAngular = DirectCast(child, eDimensionAngular)
            Dim pointTypes() As PointType = {PointType.Center, PointType.Span0, PointType.Span1}
            For Each pt In pointTypes
                dm.lPoints(pt).CausesValidation = False
                Vector2d.Assign(Vector2d.GetScaled(s.lPoints(pt), basePoint, scaleFactor), dm.lPoints(pt))
                dm.lPoints(pt).CausesValidation = True
            Next
            dm.Radius = s.Radius * scaleFactor

            SyncTextLocation(dm)
            SyncGraphicalPoints(dm)
        End Sub

        ''' <summary>
        ''' Only the center is assigned, with validation left on, so Center_Validated carries the
        ''' spans along and resyncs the text and linework.
        ''' </summary>
        Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)
            Dim s As eDimensionAngular = DirectCast(parent, eDimensionAngular)
            Dim dm As eDimensionAngular = DirectCast(child, eDimensionAngular)
            Vector2d.Assign(s.Center + v, dm.Center)
        End Sub

        ''' <summary>
        ''' Moves the center in place by adding v to it.
        ''' </summary>
        Public Overrides Sub Translate(e As IeEntity, v As Vector2d)
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            VectorBase.Add(v, dm.Center)
        End Sub

        ''' <summary>
        ''' Applies the provider's matrix, or its inverse, to the three defining points. The meta
        ''' scale is multiplied or divided by the provider's scale times annoMetaScale so that text
        ''' and arrows scale with the geometry, and then U0 and U1 and the derived points are
        ''' rebuilt.
        ''' </summary>
        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            Dim dm As eDimensionAngular = DirectCast(e, eDimensionAngular)
            Dim mtrx As MainClassLibrary.Matrix
            Dim pointTypes() As PointType = {PointType.Center, PointType.Span0, PointType.Span1}

            If inverse Then
                dm.lMetaScale /= (tp.Scale * annoMetaScale)
                mtrx = tp.MatrixInv
            Else
                dm.lMetaScale *= (tp.Scale * annoMetaScale)
                mtrx = tp.Matrix
            End If

            For Each pt In pointTypes
                dm.lPoints(pt).CausesValidation = False
                Vector2d.Transform(dm.lPoints(pt), mtrx)
                dm.lPoints(pt).CausesValidation = True
            Next

            Vector2d.Assign(Vector2d.UnitVector(dm.Span0 - dm.Center), dm.U0)
            Vector2d.Assign(Vector2d.UnitVector(dm.Span1 - dm.Center), dm.U1)

            SyncTextLocation(dm)
            SyncGraphicalPoints(dm)
        End Sub

    End Class
End Class
