' Holds the state and geometry rules of a linear dimension: two extent points, two span points on
' the dimension line, a text location, and six derived points for drawing the extension and
' dimension lines, all kept in one eleven-slot point array indexed by PointType. Editing one of
' the five editable points raises its validation handlers. Those handlers reproject the other
' points, recompute the measurement through UpdateForChangedExtents, and then reach
' UpdateTextInternal, SyncTextLocation and SyncGraphicalPoints in that order. The derived slots 5
' to 10 are computed only by SyncGraphicalPoints, so it has to run after the spans and text are
' settled. Most setters throw unless the entity is open, and handlers on the panel, entity list
' and text style are attached only while the entity has a nonzero handle.
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports MainClassLibrary

Partial Public Class eDimensionLinear

	''' <summary>
	''' Each value doubles as an index into lPoints. Slots 5 to 10 are pairs of segment ends as
	''' GetSegment reads them: 5 to 6 is the first extension line, 7 to 8 the second, and 9 to 10
	''' the dimension line.
	''' </summary>
	Public Enum PointType As Byte
		TextLocation = 0
		Extent0 = 1
		Extent1 = 2
		Span0 = 3
		Span1 = 4
		Extent0Offset = 5
		Span0ExtendedY = 6
		Extent1Offset = 7
		Span1ExtendedY = 8
		Span0ExtendedX = 9
		Span1ExtendedX = 10
	End Enum


	'====================================================================================================
	'  GLOBALS 
	'----------------------------------------------------------------------------------------------------
	Private lAngle As Double
	''' <summary>
	''' Style of the second arrowhead, drawn at the Span1 end of the path in DrawLinework; it is
	''' kept equal to lArrowStyle unless lArrowStyleDifferent is set.
	''' </summary>
	Private lArrowStyle As ArrowStyleEnum = ArrowStyleEnum.Tick
	Private lArrowStyle1 As ArrowStyleEnum = ArrowStyleEnum.Tick
	Private lArrowStyleDifferent As Boolean
	Private lArrowScale As Double = 1.0
	Private lBestFit As Boolean = True
	''' <summary>
	''' True when Extent1 lies on the positive Ux side of Extent0. It decides which way Span1 is
	''' offset from Span0, and where outside text and the dimension line ends go.
	''' </summary>
	Private lExtentsLeftToRight As Boolean
	Private lIsEditing As Boolean
	''' <summary>
	''' Rotated text box rebuilt by CalculateLayoutBox; its width decides whether the text fits
	''' between the spans.
	''' </summary>
	Protected lLayoutBox As New BoxRotated
	Private lLengthFormat As LengthFormat
	Private lMask As Boolean = True
	''' <summary>
	''' Absolute distance between the extents measured along Ux, set in UpdateForChangedExtents; it
	''' is never negative.
	''' </summary>
	Private lMeasurement As Double
	Private lMetaScale As Double = 1.0
	Protected lOverrideFormat As Boolean
	Protected lPoints(10) As Vector2d
	''' <summary>
	''' "&lt;&gt;" is a placeholder that UpdateTextInternal replaces with the formatted measurement,
	''' so the default text shows just the number.
	''' </summary>
	Protected lText As String = "<>"
	Private lTextAlignment As HorizontalAlignmentEnum = HorizontalAlignmentEnum.Center
	Protected lTextRenderer As New MainClassLibrary.TextRenderer
	Protected lTextStyle As TextStyle
	''' <summary>
	''' Ux is (cos Angle, sin Angle) and Uy is Ux turned a quarter turn counterclockwise. Both are
	''' changed in place with SetValues, so any holder of these references sees the new direction at
	''' once.
	''' </summary>
	Protected Friend Ux As New Vector2d(1.0, 0.0)
	Protected Friend Uy As New Vector2d(0.0, 1.0)

	''' <summary>
	''' Matches a token such as "&lt;4@&gt;" whose digits give a count; UpdateTextInternal replaces
	''' it with the count, "@", and the measurement divided by that count.
	''' </summary>
	Private Const nameAnalysisPattern As String = "\<(?<n>[\.0123456789]+)\@\>"
	''' <summary>
	''' Extension and Gap are base lengths; before use they are scaled through
	''' AnnotationStyle.GetArrowScale by annotation scale times meta scale.
	''' </summary>
	Private Const Extension As Double = 0.03
	Private Const Gap As Double = 0.03
	'
	'====================================================================================================
	'  GLOBAL PROPERTIES  
	'----------------------------------------------------------------------------------------------------
	<Units("rad")> _
	Public Property Angle As Double
		Get
			Return lAngle
		End Get
		Set(ByVal value As Double)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lAngle = value Then Return
			Dim del As Double
			del = value - lAngle
			lAngle = value
			Ux.SetValues(Math.Cos(lAngle), Math.Sin(lAngle))
			Uy.SetValues(-Math.Sin(lAngle), Math.Cos(lAngle))
			' Every point except Extent0 is rotated about Extent0 by the change in angle, so the
			' whole dimension pivots on its first extent. Validation is switched off per point so
			' the span and text handlers don't reproject points while the rotation is half done.
			Dim pt0 As Vector2d = lPoints(1)
			For Each pt As Vector2d In lPoints
				If pt IsNot pt0 Then
					pt.CausesValidation = False
					Vector2d.Rotate(pt, pt0, del)
					pt.CausesValidation = True
				End If
			Next
			SyncTextLocation(Me)
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Both, 0.1, 3.0, False, False, False)> _
	Public Property ArrowScale As Double
		Get
			Return lArrowScale
		End Get
		Set(ByVal value As Double)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			lArrowScale = value
		End Set
	End Property

	Public Property ArrowStyle As ArrowStyleEnum
		Get
			Return lArrowStyle
		End Get
		Set(ByVal value As ArrowStyleEnum)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lArrowStyle = value Then Return
			lArrowStyle = value
			' While the two styles are tied, the second arrow follows the first.
			If Not lArrowStyleDifferent Then lArrowStyle1 = lArrowStyle
			SyncGraphicalPoints(Me)
		End Set
	End Property

	Public Property ArrowStyle1 As ArrowStyleEnum
		Get
			Return lArrowStyle1
		End Get
		Set(ByVal value As ArrowStyleEnum)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lArrowStyle1 = value Then Return
			' Writes are dropped unless ArrowStyleDifferent is already True, so callers must set
			' that flag before this one, as AssignPartialHomogeneous does.
			If Not lArrowStyleDifferent Then Return
			lArrowStyle1 = value
			SyncGraphicalPoints(Me)
		End Set
	End Property

	Public Property ArrowStyleDifferent As Boolean
		Get
			Return lArrowStyleDifferent
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lArrowStyleDifferent = value Then Return
			lArrowStyleDifferent = value
			' Toggling the flag either way resets the second style to the first, so turning it on
			' starts both arrows alike.
			If lArrowStyle <> lArrowStyle1 Then
				lArrowStyle1 = lArrowStyle
				SyncGraphicalPoints(Me)
			End If
		End Set
	End Property

	Public Property BestFit As Boolean
		Get
			Return lBestFit
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lBestFit = value Then Return
			lBestFit = value
			' The layout box is rebuilt first because the fit test in SyncTextLocation uses its
			' width.
			Me.EntityClass.CalculateLayoutBox(Me)
			SyncTextLocation(Me)
			SyncGraphicalPoints(Me)
		End Set
	End Property

	Public ReadOnly Property EntityClass As cDimensionLinear
		Get
			Return CType(MyBase.EntityClass, cDimensionLinear)
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)> _
	Public ReadOnly Property Point0 As Vector2d Implements IeTwoPoint.Point0
		Get
			Return lPoints(1)
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)> _
	Public ReadOnly Property Point1 As Vector2d Implements IeTwoPoint.Point1
		Get
			Return lPoints(2)
		End Get
	End Property

	Public ReadOnly Property HorizontalAlignment As HorizontalAlignmentEnum Implements IeAnnotation.HorizontalAlignment
		Get
			Return HorizontalAlignmentEnum.Center
		End Get
	End Property

	Public Overridable Property IsEditing As Boolean Implements IeAnnotation.IsEditing
		Get
			Return lIsEditing
		End Get
		Protected Set(ByVal value As Boolean)
			lIsEditing = value
		End Set
	End Property

	Public ReadOnly Property IsWidthVariable As Boolean Implements IeAnnotation.IsWidthVariable
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property LayoutBox As BoxRotated Implements IeAnnotation.LayoutBox, IeAnnotation.LayoutBoxFitted
		Get
			Return lLayoutBox
		End Get
	End Property

	Public ReadOnly Property LengthFormat As LengthFormat
		Get
			Return lLengthFormat
		End Get
	End Property

	Public Property Mask As Boolean Implements IeAnnotation.Mask
		Get
			Return lMask
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			lMask = value
		End Set
	End Property

	<UnitsProvider("CadPanel", 2)> _
	Public ReadOnly Property Measurement As Double
		Get
			Return lMeasurement
		End Get
	End Property

	Public Property MetaScale As Double Implements IeAnnotation.MetaScale
		Get
			Return lMetaScale
		End Get
		Set(ByVal value As Double)
			' Unlike the other setters, this one has no open check; it rescales the text at once.
			lMetaScale = value
			UpdateTextInternal()
		End Set
	End Property

	Public Property OverrideFormat As Boolean
		Get
			Return lOverrideFormat
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If lOverrideFormat = value Then Return
			' The handler is taken off the entity's own format before the flag changes, so it is
			' attached only while the override is on.
			If lOverrideFormat Then
				RemoveHandler lLengthFormat.Changed, AddressOf LengthFormat_Changed
			End If
			lOverrideFormat = value
			If lOverrideFormat Then
				' Turning the override on starts from a copy of the panel default, so the shown
				' text only changes once that copy is edited.
				TormeVex.LengthFormat.Match(CadPanel.LengthFormatDimensionDefault, lLengthFormat)
				AddHandler lLengthFormat.Changed, AddressOf LengthFormat_Changed
			End If
			UpdateTextInternal()
		End Set
	End Property

	<UnitsProvider("CadPanel", 2)> _
	Public ReadOnly Property Span0 As Vector2d
		Get
			Return lPoints(3)
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)> _
	Public ReadOnly Property Span1 As Vector2d
		Get
			Return lPoints(4)
		End Get
	End Property

	Public ReadOnly Property SubBoxes As IEnumerable(Of BoxRotated) Implements IeAnnotation.SubBoxes
		Get
			Return {lLayoutBox}
		End Get
	End Property

	Public Property Text As String Implements IeAnnotation.Text
		Get
			Return lText
		End Get
		Set(ByVal value As String)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			lText = value
			UpdateTextInternal()
		End Set
	End Property

	Public ReadOnly Property TextAlignment As HorizontalAlignmentEnum
		Get
			Return lTextAlignment
		End Get
	End Property

	Public ReadOnly Property TextLocation As Vector2d Implements IeAnnotation.TextLocation
		Get
			Return lPoints(0)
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
		Set(ByVal value As TextStyle)
			If Not IsOpen Then
				Throw New System.Exception("Not open for editing.")
			End If
			If value Is Nothing AndAlso Debugger.IsAttached Then
				Throw New System.Exception("Atttempt to set TextStyle to Nothing.")
			End If
			' Handlers move only for entities that have a handle; an entity without one gets its
			' handler from OnHandleChanged when it receives a handle.
			If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
			lTextStyle = value

			If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then
				AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
				Me.EntityClass.CalculateLayoutBox(Me)
				SyncTextLocation(Me)
			End If
		End Set
	End Property

	Public Property TextWidth As Double Implements IeAnnotation.TextWidth
		Get
			Return lLayoutBox.Width
		End Get
		Set(ByVal value As Double)
		End Set
	End Property

	''' <summary>
	''' Runs when panel units or format, or the list's annotation scale, change. The text is
	''' reformatted before the bounding box is taken, because the box includes the text box.
	''' </summary>
	Protected Overridable Sub CadPanel_FormattingChanged(sender As Object, e As EventArgs)
		UpdateTextInternal()
		Me.EntityClass.CalculateBoundingBox(Me)
	End Sub

	Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
		Return True
	End Function

	''' <summary>
	''' Grips 0 to 3 move the extents and spans. Grip 4 moves the text and is constrained by all
	''' four others. GetAngle gives grip 4 the dimension direction and gives the rest the
	''' perpendicular.
	''' </summary>
	Protected Overrides Sub CreateGrips()
		lGrips.Clear()
		Dim ei(3) As LinkedGrip
		ei(0) = New LinkedGrip(Me, 0, lPoints(1)) 'extent 0
		ei(1) = New LinkedGrip(Me, 1, lPoints(2)) 'extent 1
		ei(2) = New LinearGrip(Me, 2, lPoints(3), Me) 'span 0
		ei(3) = New LinearGrip(Me, 3, lPoints(4), Me) 'span 1
		Dim g As New LinearGrip(Me, 4, lPoints(0), Me)
		For ii As Integer = 0 To 3
			lGrips.Add(ei(ii))
			ei(ii).ConstrainedGrips.Add(g)
			g.ConstrainingGrips.Add(ei(ii))
		Next
		lGrips.Add(g)
	End Sub

	'ChangedExtents handles extent change as well as span placement
	Private Sub Extent_Validated(sender As Object, e As ValidatingEventArgs)
		UpdateForChangedExtents(Me)
	End Sub

	''' <summary>
	''' Only the text grip (index 4) moves along the dimension direction. Every other grip, extents
	''' included, moves along the perpendicular, so dragging them never changes the angle.
	''' </summary>
	Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
		'yes, angle can be define by one of the extent points as long as its projection aginst
		'the direction perpendicular to angle is zero.  However, that constraint requires that
		'we constrain the distance between the extents.  A better solution to me is to require
		'that the text location be collinear with the extents
		If g.Index = 4 Then Return lAngle
		Return lAngle + Math.PI / 2
	End Function

	Private Sub Init()
		lMetaScale = 1.0
		' A clone, so editing the override never alters the panel default.
		lLengthFormat = CadPanel.LengthFormatDimensionDefault.Clone
		lTextStyle = CadPanel.TextStyleDictionary.DimensionsTextStyle
		' Each of the eleven slots gets its own vector. Only slots 0 to 4 get validation handlers;
		' slots 5 to 10 are derived.
		For ii As Integer = 0 To 10
			lPoints(ii) = New Vector2d
		Next
		lPoints(0) = New Vector2d
		Me.EntityClass.AddValidationHandlers(Me, New Vector2d() {lPoints(1), _
																														lPoints(2), _
																														lPoints(3), _
																														lPoints(4), _
																														lPoints(0)})

		' Extents recompute the measurement after a change. Spans are reprojected while
		' validating, and the text is snapped onto the span line while validating and decides best
		' fit after validation.
		AddHandler lPoints(1).Validated, AddressOf Extent_Validated
		AddHandler lPoints(2).Validated, AddressOf Extent_Validated
		AddHandler lPoints(3).Validating, AddressOf Span0_Validating
		AddHandler lPoints(4).Validating, AddressOf Span1_Validating
		AddHandler lPoints(0).Validated, AddressOf TextLocation_Validated
		AddHandler lPoints(0).Validating, AddressOf TextLocation_Validating
		CreateGrips()
	End Sub

	''' <summary>
	''' Attached only while OverrideFormat is True, to the entity's own format.
	''' </summary>
	Protected Overridable Sub LengthFormat_Changed(sender As Object, e As ObjectChangedEventArgs)
		If Not IsOpen Then
			Throw New System.Exception("Not open for editing.")
		End If
		Me.EntityClass.CalculateLayoutBox(Me)
		UpdateTextInternal()
	End Sub

	Protected Sub New(eLst As EntityList, ci As eEntity.cEntity)
		MyBase.New(eLst, ci)
		Init()

	End Sub

	Public Sub New(eLst As EntityList)
		MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cDimensionLinear)))
		Init()
	End Sub

	Protected Overrides Sub OnEntityListChanged(e As EntityListChangedEventArgs)
		CadPanel_FormattingChanged(Nothing, Nothing)
		MyBase.OnEntityListChanged(e)
	End Sub

	''' <summary>
	''' When the handle drops to zero, the handlers on the old list are detached. When the handle
	''' goes from zero to a value, they are attached, and the layout, text location and bounding box
	''' are computed in that order, since the bounding box takes in the layout box.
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
			Me.EntityClass.CalculateLayoutBox(Me)
			SyncTextLocation(Me)
			Me.EntityClass.CalculateBoundingBox(Me)
		End If
		MyBase.OnHandleChanged(e)

	End Sub

	Protected Overridable Sub OnMeasurementChanged(e As EventArgs)
		UpdateTextInternal()
	End Sub


	''' <summary>
	''' Same as the Angle setter, but it leaves every point where it is. Mirror, Rotate, Scale,
	''' Translate and Transform have already placed the points, and use this only to realign Ux, Uy
	''' and the text.
	''' </summary>
	Private Sub SetAngleInternal(value As Double)
		If Not IsOpen Then
			Throw New System.Exception("Not open for editing.")
		End If
		If lAngle = value Then Return
		Dim del As Double
		del = value - lAngle
		lAngle = value
		Ux.SetValues(Math.Cos(lAngle), Math.Sin(lAngle))
		Uy.SetValues(-Math.Sin(lAngle), Math.Cos(lAngle))
		SyncTextLocation(Me)
	End Sub

	''' <summary>
	''' Span0 is first pulled onto the perpendicular through Extent0, then Span1 is placed one
	''' measurement away along Ux, so dragging a span moves the dimension line parallel to itself.
	''' Example: Extent0 (0,0), Ux (1,0), measurement 5, extents left to right, Span0 dragged to
	''' (2,3): Span0 becomes (0,3) and Span1 becomes (5,3).
	''' </summary>
	Private Sub Span0_Validating(sender As Object, e As ValidatingEventArgs)
		ConstrainSpanPoints(Me, 0)
		Dim sgn As Integer = -1
		If lExtentsLeftToRight Then
			sgn = 1I
		End If
		lPoints(4).CausesValidation = False
		Vector2d.Assign(lPoints(3) + sgn * Ux * lMeasurement, lPoints(4))
		lPoints(4).CausesValidation = True
		SyncTextLocation(Me)
		SyncGraphicalPoints(Me)

	End Sub

	''' <summary>
	''' Mirror image of Span0_Validating: Span1 is held on the perpendicular through Extent1, and
	''' Span0 is placed back one measurement along Ux.
	''' </summary>
	Private Sub Span1_Validating(sender As Object, e As ValidatingEventArgs)
		ConstrainSpanPoints(Me, 1)
		Dim sgn As Integer = 1
		If lExtentsLeftToRight Then sgn = -1
		lPoints(3).CausesValidation = False
		Vector2d.Assign(lPoints(4) + sgn * Ux * lMeasurement, lPoints(3))
		lPoints(3).CausesValidation = True
		SyncTextLocation(Me)
		SyncGraphicalPoints(Me)

	End Sub

	Private Sub TextLocation_Validated(sender As Object, e As ValidatingEventArgs)
		' Dropping the text close to the span midpoint turns best fit back on. The radius is 0.01
		' times annotation scale times meta scale, e.g. 0.5 at annotation scale 50.
		If Vector2d.Distance(TextLocation, Vector2d.InterpolatedPoint(Span0, Span1, 0.5)) < 0.01 * Me.EntityList.AnnotationScale * lMetaScale Then
			lBestFit = True
			lTextAlignment = HorizontalAlignmentEnum.Center
			Me.EntityClass.CalculateLayoutBox(Me)
			SyncTextLocation(Me)
			SyncGraphicalPoints(Me)
		Else
			lBestFit = False
			' t0 and t1 are the span positions along Ux measured from the text. Opposite signs put
			' the text between them (Center); a positive t1 puts the text before the spans (Left);
			' otherwise the text is past them (Right).
			Dim t0 As Double = Vector2d.Dot(lPoints(3) - lPoints(0), Ux)
			Dim t1 As Double = Vector2d.Dot(lPoints(4) - lPoints(0), Ux)
			If (t0 * t1) < 0.0 Then
				lTextAlignment = HorizontalAlignmentEnum.Center
			ElseIf t1 > 0.0 Then
				lTextAlignment = HorizontalAlignmentEnum.Left
			Else
				lTextAlignment = HorizontalAlignmentEnum.Right
			End If
			Me.EntityClass.CalculateLayoutBox(Me)
			SyncTextLocation(Me)
			SyncGraphicalPoints(Me)
		End If
	End Sub

	Private Sub TextLocation_Validating(sender As Object, e As ValidatingEventArgs)
		Dim s0 As Vector2d = lPoints(3)
		Dim s1 As Vector2d = lPoints(4)
		Dim t As Vector2d = lPoints(0)
		' The text point is forced onto the line through the spans, extended past them, so it can
		' move only along the dimension line.
		Dim N As Vector2d = Vector2d.Nearest(t, s0, s1, OnSegmentOptionEnum.Extend)

		t.CausesValidation = False
		Vector2d.Assign(N, t)
		t.CausesValidation = True


	End Sub

	Protected Overridable Sub TextStyle_Closed(sender As Object, e As ObjectChangedEventArgs)
		Me.EntityClass.CalculateLayoutBox(Me)
		SyncTextLocation(Me)
		Me.EntityClass.CalculateBoundingBox(Me)
	End Sub

	''' <summary>
	''' Example: with measurement 12, "&lt;&gt;" becomes the formatted 12, and "&lt;4@&gt;" becomes
	''' "4@" followed by the formatted 3. A count containing a decimal point fails Integer.TryParse,
	''' and the token is left as written. Layout, text location and graphical points follow because
	''' the text width may have changed.
	''' </summary>
	Protected Overridable Sub UpdateTextInternal()
		Dim lenF As LengthFormat
		If lOverrideFormat Then
			lenF = lLengthFormat
		Else
			lenF = CadPanel.LengthFormatDimensionDefault
		End If
		Dim txt As String = lText.Replace("<>", lenF.GetFormattedString(lMeasurement))
		Dim m As Match = Regex.Match(txt, nameAnalysisPattern)
		If m.Success Then
			Dim pattern As Integer
			If Integer.TryParse(m.Result("${n}"), pattern) Then
				txt = Regex.Replace(txt, nameAnalysisPattern, pattern.ToString & "@" & lenF.GetFormattedString(lMeasurement / pattern))
			End If
		End If
		lTextRenderer.Text = txt
		Me.EntityClass.CalculateLayoutBox(Me)
		SyncTextLocation(Me)
		SyncGraphicalPoints(Me)
	End Sub

	''' <summary>
	''' whichSpan 0 or 1 treats one span and 2 treats both. Only the Uy component of the span's
	''' offset from its extent is kept, so the span ends up on the perpendicular through its extent.
	''' </summary>
	Private Shared Sub ConstrainSpanPoints(dm As eDimensionLinear, whichSpan As Byte)
		Dim sp As Double
		If whichSpan = 0 OrElse whichSpan = 2 Then
			sp = Vector2d.Dot(dm.lPoints(3) - dm.lPoints(1), dm.Uy)
			dm.lPoints(3).CausesValidation = False
			Vector2d.Assign(dm.lPoints(1) + sp * dm.Uy, dm.lPoints(3))
			dm.lPoints(3).CausesValidation = True
		End If
		If whichSpan = 1 OrElse whichSpan = 2 Then
			sp = Vector2d.Dot(dm.lPoints(4) - dm.lPoints(2), dm.Uy)
			dm.lPoints(4).CausesValidation = False
			Vector2d.Assign(dm.lPoints(2) + sp * dm.Uy, dm.lPoints(4))
			dm.lPoints(4).CausesValidation = True
		End If

	End Sub

	''' <summary>
	''' The extent segments are short ticks from the extent point along +Uy, 0.05 times the scaled
	''' Extension long. The other three come from the derived slots, so SyncGraphicalPoints must
	''' have run. Types not listed throw.
	''' </summary>
	Public Shared Function GetSegment(dm As eDimensionLinear, index As eDimensionLinear.PointType) As LineSegment
		Select Case index
			Case PointType.Extent0
				Return New LineSegment(dm.lPoints(1), dm.lPoints(1) + (dm.Uy * dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Extension) * 0.05R))
			Case PointType.Extent1
				Return New LineSegment(dm.lPoints(2), dm.lPoints(2) + (dm.Uy * dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Extension) * 0.05R))
			Case PointType.Extent0Offset
				Return New LineSegment(dm.lPoints(5), dm.lPoints(6))
			Case PointType.Extent1Offset
				Return New LineSegment(dm.lPoints(7), dm.lPoints(8))
			Case PointType.Span0ExtendedX
				Return New LineSegment(dm.lPoints(9), dm.lPoints(10))
			Case Else
				Throw New System.Exception("Not defined for " & index.ToString)
		End Select
	End Function

	''' <summary>
	''' For the three triangle styles, SyncGraphicalPoints doesn't extend the dimension line past
	''' that span.
	''' </summary>
	Public Shared Function SuppressExtensionLine(style As ArrowStyleEnum) As Boolean
		Select Case style
			Case ArrowStyleEnum.TriangleClosedFilled, ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleOpen
				Return True
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Adds a quarter turn (positive when clockwise is True), rotates both spans about Point0, and
	''' lets UpdateForChangedExtents recompute measurement and direction from the unchanged extents.
	''' </summary>
	Public Shared Sub RotateOrtho(dm As eDimensionLinear, clockwise As Boolean)
		Dim ang As Double
		If clockwise Then
			ang = Math.PI / 2
		Else
			ang = -Math.PI / 2
		End If
		dm.lAngle += ang
		dm.Ux.SetValues(Math.Cos(dm.lAngle), Math.Sin(dm.lAngle))
		dm.Uy.SetValues(-Math.Sin(dm.lAngle), Math.Cos(dm.lAngle))
		dm.Span0.CausesValidation = False
		dm.Span1.CausesValidation = False
		Vector2d.Rotate(dm.Span0, dm.Point0, ang)
		Vector2d.Rotate(dm.Span1, dm.Point0, ang)
		dm.Span0.CausesValidation = True
		dm.Span1.CausesValidation = True
		UpdateForChangedExtents(dm)
	End Sub


	''' <summary>
	''' Rebuilds slots 5 to 10 from the extents, spans, text location, layout width and arrow
	''' styles. Each extension line starts a small extension away from its extent point, and runs a
	''' gap past the dimension line. The dimension line's ends depend on text alignment and
	''' direction.
	''' </summary>
	Protected Friend Shared Sub SyncGraphicalPoints(dm As eDimensionLinear)
		'Assumes all other points have been sync'ed
		Dim d As Double
		Dim Expanded As Double = dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Extension)
		Dim gapScaled As Double = dm.CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, Gap)

		' Which side of each extent its span lies on, along Uy; a span level with its extent
		' counts as the positive side.
		Dim sgn0 As Integer = Math.Sign(Vector2d.Dot(dm.Uy, dm.Span0 - dm.Point0))
		Dim sgn1 As Integer = Math.Sign(Vector2d.Dot(dm.Uy, dm.Span1 - dm.Point1))
		If sgn0 = 0 Then sgn0 = 1
		If sgn1 = 0 Then sgn1 = 1

		Dim uExt As Vector2d = Expanded * dm.Uy
		Dim uGap As Vector2d = gapScaled * dm.Uy
		d = Vector2d.Distance(dm.lPoints(1), dm.lPoints(3))
		' Example: scaled gap 0.5 and extension 0.5, with Span0 3 from Extent0. Since 3 is more
		' than 1, the extension line starts 0.5 off the extent toward the span. If the span were
		' closer, the start would be put 0.5 short of the span instead, so the line stays one gap
		' long.
		If d > gapScaled + Expanded Then
			Vector2d.Assign(dm.lPoints(1) + sgn0 * uExt, dm.lPoints(5))
		Else
			Vector2d.Assign(dm.lPoints(3) - sgn0 * uGap, dm.lPoints(5))
		End If

		d = Vector2d.Distance(dm.lPoints(2), dm.lPoints(4))
		If d > gapScaled + Expanded Then
			Vector2d.Assign(dm.lPoints(2) + sgn1 * uExt, dm.lPoints(7))
		Else
			Vector2d.Assign(dm.lPoints(4) - sgn1 * uGap, dm.lPoints(7))
		End If

		Vector2d.Assign(dm.lPoints(3) + sgn0 * uGap, dm.lPoints(6))
		Vector2d.Assign(dm.lPoints(4) + sgn1 * uGap, dm.lPoints(8))

		' uGap and ex0 are reused as Ux offsets for the Span0 and Span1 ends of the dimension
		' line. Each is zero when its arrow style suppresses the extension.
		Dim ex0 As Vector2d = uGap.Clone
		If SuppressExtensionLine(dm.ArrowStyle) Then
			uGap = 0.0 * dm.Ux
		Else
			uGap = gapScaled * dm.Ux
		End If
		If SuppressExtensionLine(dm.ArrowStyle1) Then
			ex0 = 0.0 * dm.Ux
		Else
			ex0 = gapScaled * dm.Ux
		End If

		' When the text is outside on one side, the dimension line is run from 0.6 box widths
		' beyond the text center to the far span. When the text is centered, the line runs between
		' the spans plus the offsets.
		If dm.lTextAlignment = HorizontalAlignmentEnum.Left AndAlso dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(0) - 0.6 * dm.lLayoutBox.Width * dm.Ux, dm.lPoints(9)) 'left of left span
			Vector2d.Assign(dm.lPoints(4) + ex0, dm.lPoints(10)) 'right span
		ElseIf dm.lTextAlignment = HorizontalAlignmentEnum.Left AndAlso Not dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(3) + uGap, dm.lPoints(9))
			Vector2d.Assign(dm.lPoints(0) - 0.6 * dm.lLayoutBox.Width * dm.Ux, dm.lPoints(10))
		ElseIf dm.lTextAlignment = HorizontalAlignmentEnum.Right AndAlso dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(3) - uGap, dm.lPoints(9))
			Vector2d.Assign(dm.lPoints(0) + 0.6 * dm.lLayoutBox.Width * dm.Ux, dm.lPoints(10))
		ElseIf dm.lTextAlignment = HorizontalAlignmentEnum.Right AndAlso Not dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(0) + 0.6 * dm.lLayoutBox.Width * dm.Ux, dm.lPoints(9))
			Vector2d.Assign(dm.lPoints(4) - ex0, dm.lPoints(10))
		ElseIf dm.lTextAlignment = HorizontalAlignmentEnum.Center AndAlso dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(3) - uGap, dm.lPoints(9))
			Vector2d.Assign(dm.lPoints(4) + ex0, dm.lPoints(10))
		ElseIf dm.lTextAlignment = HorizontalAlignmentEnum.Center AndAlso Not dm.lExtentsLeftToRight Then
			Vector2d.Assign(dm.lPoints(3) + uGap, dm.lPoints(9))
			Vector2d.Assign(dm.lPoints(4) - ex0, dm.lPoints(10))
		End If

	End Sub

	''' <summary>
	''' The layout box is computed first because the fit test needs its width, and again at the end
	''' because the text has moved. With best fit, text goes to the span midpoint when 90 percent of
	''' the measurement exceeds the box width. Otherwise it goes 0.6 widths beyond Span1. Example:
	''' measurement 10 and width 12 fail the test (9 is not more than 12), so the text is placed 7.2
	''' past Span1.
	''' </summary>
	Protected Friend Shared Sub SyncTextLocation(dm As eDimensionLinear)
		dm.EntityClass.CalculateLayoutBox(dm)
		If dm.lBestFit Then
			dm.lPoints(0).CausesValidation = False
			If dm.lMeasurement * 0.9 > dm.lLayoutBox.Width Then
				Vector2d.Assign(Vector2d.InterpolatedPoint(dm.lPoints(3), dm.lPoints(4), 0.5), dm.lPoints(0))
				dm.lTextAlignment = HorizontalAlignmentEnum.Center
			Else
				Dim sgn As Integer = -1
				If dm.lExtentsLeftToRight Then
					sgn = 1
					dm.lTextAlignment = HorizontalAlignmentEnum.Right
				Else
					dm.lTextAlignment = HorizontalAlignmentEnum.Left

				End If
				Vector2d.Assign(dm.lPoints(4) + sgn * 0.6 * dm.lLayoutBox.Width * dm.Ux, dm.lPoints(0))
			End If
			dm.lPoints(0).CausesValidation = True
		Else
			' Without best fit, the text keeps its position along Ux but is dropped onto the span
			' line, and its alignment is chosen the same way as in TextLocation_Validated.
			Dim t0 As Double = Vector2d.Dot(dm.lPoints(3) - dm.lPoints(0), dm.Ux)
			Dim t1 As Double = Vector2d.Dot(dm.lPoints(4) - dm.lPoints(0), dm.Ux)
			dm.lPoints(0).CausesValidation = False
			Vector2d.Assign(dm.lPoints(3) - t0 * dm.Ux, dm.lPoints(0))
			dm.lPoints(0).CausesValidation = True
			If (t0 * t1) < 0.0 Then
				dm.lTextAlignment = HorizontalAlignmentEnum.Center
			ElseIf t1 > 0.0 Then
				dm.lTextAlignment = HorizontalAlignmentEnum.Left
			Else
				dm.lTextAlignment = HorizontalAlignmentEnum.Right
			End If
		End If
		dm.EntityClass.CalculateLayoutBox(dm)
	End Sub

	''' <summary>
	''' Example: Ux (1,0), Extent0 (0,0), Extent1 (-4,2): the projection is -4, so the extents run
	''' right to left, the measurement is 4, and both spans are pulled back onto the perpendiculars
	''' through their extents before the text is rebuilt.
	''' </summary>
	Friend Shared Sub UpdateForChangedExtents(dm As eDimensionLinear)
		Dim dv As Vector2d = dm.lPoints(2) - dm.lPoints(1)
		Dim del As Double = Vector2d.Dot(dv, dm.Ux)
		dm.lExtentsLeftToRight = del > 0
		dm.lMeasurement = Math.Abs(del)
		ConstrainSpanPoints(dm, 2)
		dm.OnMeasurementChanged(New EventArgs)
	End Sub

End Class
