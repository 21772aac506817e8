' Models a reinforcing bar cut in section as a CAD entity: a filled circle at one location that
' can carry a circular or square end head. Size drives everything else. UpdateSize looks up the
' inch diameter and area, converts them to the panel's units and calls UpdateHead, which rebuilds
' the head radius or square corners and then the bounding box through the nested cRebarSect class.
' cRebarSect holds the shared drawing, hit testing, snapping, copying and transform logic, and
' reads the private fields of whichever entity it is given. Property setters require the entity to
' be open and rerun these updates so the cached geometry stays in step.
Option Explicit On
Option Strict On
Option Infer Off

Imports MainClassLibrary
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Public Class eRebarSect
	Inherits eEntity
	Private lAngle As Double
	Private lBarArea As Double
	Private lBarAreaImperial As Double
	Private lDiameter As Double
	''' <summary>
	''' Diameter multiplied by MetaScale. Drawing, selection, snapping and the bounding box without
	''' a head all use this value rather than lDiameter.
	''' </summary>
	Private diameterMS As Double
	Private lDiameterImperial As Double
	Private lDisplayLocationText As Boolean
	Private lDisplaySize As Boolean
	''' <summary>
	''' Four corners of a square head, or Nothing when the head is circular or absent. While it is
	''' non-null, a Validated handler on lLocation rebuilds the corners when the location changes.
	''' </summary>
	Private headPoints() As Vector2d
	''' <summary>
	''' Half the head width times MetaScale for circular heads, and zero for square heads or no
	''' head; HeadShape uses this to tell the shapes apart.
	''' </summary>
	Private headRadius As Double
	Private lLocation As New Vector2d
	Private lMetaScale As Double = 1
	''' <summary>
	''' Starts at 5, a size IsValidSize accepts, so the constructor's UpdateSize finds a table
	''' entry.
	''' </summary>
	Private lSize As Integer = 5
	Private lTermination As TerminationTypeEnum
	''' <summary>
	''' Shared inch unit object; the head-width and diameter tables are in inches and are converted
	''' from it.
	''' </summary>
	Private Shared inUnits As Units = Units.GetUnits("in")
	<UnitsAttribute("rad")>
	Public Property Angle() As Double
		Get
			Return lAngle
		End Get
		Set(ByVal value As Double)
			' Each setter in this class throws unless Open has been called first, so code that
			' changes the entity must open it before any assignment.
			If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
			lAngle = value
			' Only the square head's corners depend on the angle, but UpdateHead runs for any head
			' and also refreshes the bounding box.
			If lTermination <> TerminationTypeEnum.None Then UpdateHead(Me)
		End Set
	End Property
	<UnitsProviderAttribute("CadPanel", 4)>
	Public ReadOnly Property BarArea() As Double
		Get
			' Panel-unit value derived in UpdateSize from lBarAreaImperial; it has no setter and
			' changes only through Size or a units change.
			Return lBarArea
		End Get
	End Property
	<UnitsAttribute("in2")>
	Public ReadOnly Property BarAreaImperial() As Double
		Get
			Return lBarAreaImperial
		End Get
	End Property
	<UnitsProviderAttribute("CadPanel", 2)>
	Public ReadOnly Property Diameter() As Double
		Get
			Return lDiameter
		End Get
	End Property
	<UnitsAttribute("in")>
	Public ReadOnly Property DiameterImperial() As Double
		Get
			Return lDiameterImperial
		End Get
	End Property
	Public Property DisplayLocationText() As Boolean
		Get
			Return lDisplayLocationText
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then Throw New Exception("Not open for editing.")
			lDisplayLocationText = value
		End Set
	End Property
	Public Property DisplaySize() As Boolean
		Get
			Return lDisplaySize
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then Throw New Exception("Not open for editing.")
			lDisplaySize = value
		End Set
	End Property
	Public ReadOnly Property HeadShape() As HeadShapeEnum
		Get
			' Circular when headRadius is positive, which happens for Type1 heads and size-18
			' Type2 heads while MetaScale is positive; other Type2 sizes have zero radius and
			' report Square.
			If lTermination = TerminationTypeEnum.None Then Return HeadShapeEnum.None
			If headRadius > 0 Then Return HeadShapeEnum.Circular
			Return HeadShapeEnum.Square
		End Get
	End Property
	<UnitsProviderAttribute("CadPanel", 2)>
	Public ReadOnly Property Location() As Vector2d
		Get
			Return lLocation
		End Get
	End Property
	Public Property MetaScale() As Double
		Get
			Return lMetaScale
		End Get
		Set(ByVal value As Double)
			If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
			lMetaScale = value
			' UpdateSize recomputes diameterMS again and rebuilds the head, whose radius or
			' corners also scale with MetaScale.
			diameterMS = lDiameter * lMetaScale
			UpdateSize(Me)
		End Set
	End Property
	<NumericValidationAttributes(UseRangeEnum.Both, 3, 18, False, False, False)>
	Public Property Size() As Integer
		Get
			Return lSize
		End Get
		Set(ByVal value As Integer)
			If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
			' IsValidSize accepts 3 to 11, 14 and 18, so for example 12 throws here and 14 is
			' stored.
			If Not IsValidSize(value) Then Throw New ArgumentOutOfRangeException("Invalid bar size: " & value.ToString & ".")
			lSize = value
			UpdateSize(Me)
		End Set
	End Property
	Public Property Termination() As TerminationTypeEnum
		Get
			Return lTermination
		End Get
		Set(ByVal value As TerminationTypeEnum)
			If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
			' An unchanged value, or a head that the current size cannot take, is ignored without
			' an error; for example Type1 on size 3 or size 14 leaves Termination as it was.
			If value = lTermination Then Exit Property
			If value <> TerminationTypeEnum.None AndAlso Not IsValidForHead(lSize, value) Then Exit Property
			lTermination = value
			UpdateHead(Me)
		End Set
	End Property
	Protected Overridable Sub CadPanel_FormattingChanged(ByVal sender As Object, ByVal e As EventArgs)
		' A units or format change means the metric area and diameter, and the head built from
		' them, must be converted again.
		UpdateSize(Me)
	End Sub
	Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
		Return True
	End Function
	Protected Overrides Sub CreateGrips()
		lGrips.Clear()
		' One grip with index 0, bound to lLocation, so dragging it moves the bar.
		lGrips.Add(New Grip(Me, 0, lLocation))
		OnGripsCreated(New EventArgs())
	End Sub
	Public Shared Function GetFencePoints(ByVal rb As eRebarSect) As Vector2d()
		' Approximates only the bar circle, over the full turn from 0 to 2π radians, with the
		' radius taken from the unscaled diameter; any head is left out.
		Return DirectCast(Vector2d.GetFencePoints(rb.lLocation, rb.lDiameter / 2.0, 0, 6.283185307179586, 3, 0.15707963267948966, True, True), List(Of Vector2d)).ToArray
	End Function
	''' <summary>
	''' Head widths in inches. Combinations with no case return 0, the Double default: Type1 outside
	''' sizes 4 to 11, Type2 below 5 or at 12, 13 and 15 to 17, and None.
	''' </summary>
	Public Shared Function GetHeadWidth(ByVal size As Integer, ByVal t As TerminationTypeEnum) As Double
		Select Case t
			Case TerminationTypeEnum.Type1HeadBackground, TerminationTypeEnum.Type1HeadForeground
				Select Case size
					Case Is < 4 : Return 0
					Case Is > 11 : Return 0
					Case 4 : Return 1.14
					Case 5 : Return 1.42
					Case 6 : Return 1.69
					Case 7 : Return 1.97
					Case 8 : Return 2.25
					Case 9 : Return 2.56
					Case 10 : Return 2.87
					Case 11 : Return 3.19
				End Select
			Case TerminationTypeEnum.Type2HeadBackground, TerminationTypeEnum.Type2HeadForeground
				Select Case size
					Case Is < 5 : Return 0
					Case 5 : Return 2
					Case 6 : Return 2.25
					Case 7 : Return 2.5
					Case 8 : Return 3
					Case 9 : Return 3.25
					Case 10 : Return 3.5
					Case 11 : Return 4
					Case 14 : Return 5
					Case 18 : Return 7.2
				End Select
			Case Else
				Return 0
		End Select
	End Function
	Public Shared Function GetHeadWidth(ByVal rb As eRebarSect) As Double
		' Converts the inch table value to the panel's length units; with the panel in inches,
		' size 8 with a Type1 head returns 2.25 unchanged.
		Return Units.Convert(GetHeadWidth(rb.lSize, rb.lTermination), inUnits, rb.CadPanel.LengthUnits)
	End Function
	''' <summary>
	''' Unlisted sizes return 0. UpdateSize repeats this table and the diameter table inline, so a
	''' change to one must be mirrored in the other.
	''' </summary>
	Public Shared Function GetImperialBarArea(ByVal barSize As Integer) As Double
		Select Case barSize
			Case 3 : Return 0.11
			Case 4 : Return 0.2
			Case 5 : Return 0.31
			Case 6 : Return 0.44
			Case 7 : Return 0.6
			Case 8 : Return 0.79
			Case 9 : Return 1
			Case 10 : Return 1.27
			Case 11 : Return 1.56
			Case 14 : Return 2.25
			Case 18 : Return 4
		End Select
	End Function
	Public Shared Function GetImperialBarDiameter(ByVal barSize As Integer) As Double
		Select Case barSize
			Case 3 : Return 0.375
			Case 4 : Return 0.5
			Case 5 : Return 0.625
			Case 6 : Return 0.75
			Case 7 : Return 0.875
			Case 8 : Return 1
			Case 9 : Return 1.128
			Case 10 : Return 1.27
			Case 11 : Return 1.41
			Case 14 : Return 1.693
			Case 18 : Return 2.257
		End Select
	End Function
	''' <summary>
	''' Only sizes 3 to 11, 14 and 18 fall through to True; for example 13 and 16 return False.
	''' </summary>
	Public Shared Function IsValidSize(ByVal size As Integer) As Boolean
		Select Case size
			Case Is < 3 : Return False
			Case 12 : Return False
			Case 13 : Return False
			Case 15 To 17 : Return False
			Case Is > 18 : Return False
		End Select
		Return True
	End Function
	''' <summary>
	''' Terminations not named here, including None, fall through to the Boolean default False, so
	''' callers test for None before calling.
	''' </summary>
	Public Shared Function IsValidForHead(ByVal size As Integer, ByVal termination As TerminationTypeEnum) As Boolean
		Select Case termination
			Case TerminationTypeEnum.Type1HeadBackground, TerminationTypeEnum.Type1HeadForeground
				Select Case size
					Case Is < 4 : Return False
					Case Is > 11 : Return False
				End Select
				Return True
			Case TerminationTypeEnum.Type2HeadBackground, TerminationTypeEnum.Type2HeadForeground
				Select Case size
					Case Is < 5 : Return False
				End Select
				Return True
		End Select
	End Function
	Private Sub Location_Validated(ByVal sender As Object, ByVal e As EventArgs)
		' Attached only while square-head corners exist, so moving the location drags the four
		' corners along with it.
		UpdateHead(Me)
	End Sub
	Public Sub New(ByVal eLst As EntityList)
		' The base entity is built on the panel's shared cRebarSect instance, which supplies the
		' behaviour of the nested class below.
		MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eRebarSect.cRebarSect)))
		AddHandler Me.CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
		' Derives the diameter and area from the default size 5 and computes the first bounding
		' box before grips are made.
		UpdateSize(Me)
		CreateGrips()
	End Sub
	Public Overrides Function ToString() As String
		' A size-5 bar appends " #5" to the base text.
		Return MyBase.ToString & " #" & Size.ToString
	End Function
	''' <summary>
	''' Rebuilds head geometry from termination, size, angle, MetaScale and location, then
	''' recalculates the bounding box, so every head change ends with a current box.
	''' </summary>
	Private Shared Sub UpdateHead(ByVal rb As eRebarSect)
		Select Case rb.lTermination
			Case TerminationTypeEnum.None
				' Clearing the corners and detaching the handler always happen together, mirroring
				' the attach below, so the handler is never left registered twice or on a circular
				' head.
				If rb.headPoints IsNot Nothing Then
					rb.headPoints = Nothing
					RemoveHandler rb.lLocation.Validated, AddressOf rb.Location_Validated
				End If
				rb.headRadius = 0
			Case TerminationTypeEnum.Type1HeadBackground, TerminationTypeEnum.Type1HeadForeground
				If rb.headPoints IsNot Nothing Then
					rb.headPoints = Nothing
					RemoveHandler rb.lLocation.Validated, AddressOf rb.Location_Validated
				End If
				' Example: size 8, MetaScale 2, panel in inches gives 2 × 2.25 / 2 = 2.25 as the
				' circle radius.
				rb.headRadius = rb.lMetaScale * GetHeadWidth(rb) / 2.0
			Case TerminationTypeEnum.Type2HeadBackground, TerminationTypeEnum.Type2HeadForeground
				' Type2 size 18 is drawn as a circle like Type1; the other Type2 sizes get a
				' square.
				If rb.Size = 18 Then
					If rb.headPoints IsNot Nothing Then
						rb.headPoints = Nothing
						RemoveHandler rb.lLocation.Validated, AddressOf rb.Location_Validated
					End If
					rb.headRadius = rb.lMetaScale * GetHeadWidth(rb) / 2.0
				Else
					Dim a, b, c As Vector2d
					' The array and the handler are created only on the first square build; later
					' calls overwrite the same four corners.
					If rb.headPoints Is Nothing Then
						rb.headPoints = New Vector2d(3) {}
						For d As Integer = 0 To 3
							rb.headPoints(d) = New Vector2d
						Next
						AddHandler rb.lLocation.Validated, AddressOf rb.Location_Validated
					End If
					' Example: angle 0, MetaScale 1, Type2 size 5 in inches gives b = (1, 0) and c
					' a quarter turn of it, so the corners lie one unit off the location on each
					' axis, a 2 by 2 square.
					b = New Vector2d(Math.Cos(rb.lAngle), Math.Sin(rb.lAngle))
					VectorBase.Scale(b, rb.lMetaScale * 0.5 * GetHeadWidth(rb))
					c = Vector2d.GetRotated90(b, False)
					a = rb.lLocation
					Vector2d.Assign(a + b + c, rb.headPoints(0))
					Vector2d.Assign(a - b + c, rb.headPoints(1))
					Vector2d.Assign(a - b - c, rb.headPoints(2))
					Vector2d.Assign(a + b - c, rb.headPoints(3))
					rb.headRadius = 0
				End If
		End Select
		' Reached for every termination, so callers that change the head need no separate bounding
		' box call.
		rb.EntityClass.CalculateBoundingBox(rb)
	End Sub
	Private Shared Sub UpdateSize(ByVal rb As eRebarSect)
		' Sizes outside this table keep their previous imperial values; the Size setter rejects
		' them beforehand.
		Select Case rb.lSize
			Case 3
				rb.lBarAreaImperial = 0.11
				rb.lDiameterImperial = 0.375
			Case 4
				rb.lBarAreaImperial = 0.2
				rb.lDiameterImperial = 0.5
			Case 5
				rb.lBarAreaImperial = 0.31
				rb.lDiameterImperial = 0.625
			Case 6
				rb.lBarAreaImperial = 0.44
				rb.lDiameterImperial = 0.75
			Case 7
				rb.lBarAreaImperial = 0.6
				rb.lDiameterImperial = 0.875
			Case 8
				rb.lBarAreaImperial = 0.79
				rb.lDiameterImperial = 1
			Case 9
				rb.lBarAreaImperial = 1
				rb.lDiameterImperial = 1.128
			Case 10
				rb.lBarAreaImperial = 1.27
				rb.lDiameterImperial = 1.27
			Case 11
				rb.lBarAreaImperial = 1.56
				rb.lDiameterImperial = 1.41
			Case 14
				rb.lBarAreaImperial = 2.25
				rb.lDiameterImperial = 1.693
			Case 18
				rb.lBarAreaImperial = 4
				rb.lDiameterImperial = 2.257
		End Select
		' Area uses the panel's unit slot 4, the same slot the BarArea attribute names, while the
		' diameter uses the length units.
		rb.lBarArea = Units.Convert(rb.lBarAreaImperial, Units.GetUnits("in2"), rb.CadPanel.GetUnits(4))
		rb.lDiameter = Units.Convert(rb.lDiameterImperial, inUnits, rb.CadPanel.LengthUnits)
		rb.diameterMS = rb.lDiameter * rb.lMetaScale
		' If a size change leaves a head the new size cannot take, the termination drops to None
		' and the head is no longer drawn.
		If rb.lTermination <> TerminationTypeEnum.None AndAlso Not IsValidForHead(rb.lSize, rb.lTermination) Then
			rb.lTermination = TerminationTypeEnum.None
		ElseIf rb.lTermination <> TerminationTypeEnum.None Then
			UpdateHead(rb)
		End If
		' When a head remains, UpdateHead has already rebuilt the bounding box, so it is only
		' computed here for the no-head case.
		If rb.lTermination = TerminationTypeEnum.None Then rb.EntityClass.CalculateBoundingBox(rb)
	End Sub
#Region " Class cRebarSect"
	''' <summary>
	''' Shared behaviour for all rebar sections on a panel; each method casts the entity it receives
	''' and works directly on its private fields.
	''' </summary>
	Public Class cRebarSect
		Inherits eEntity.cEntity
		Implements IcAssignPartialHomogeneous
		Implements IcRedundant
		Public Overrides ReadOnly Property DrawOrderPriority() As DrawOrderPriorityEnum
			Get
				' Drawn in the point priority band.
				DrawOrderPriority = DrawOrderPriorityEnum.Point
			End Get
		End Property
		Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
			Get
				' Builds a fresh editor on every read.
				Return New EntityEditorRebarSect(Me.CadPanel)
			End Get
		End Property
		Public Overrides ReadOnly Property eType As Type
			Get
				eType = GetType(eRebarSect)
			End Get
		End Property
		Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
			Dim rbs As eRebarSect = DirectCast(source, eRebarSect)
			Dim rbd As eRebarSect = DirectCast(dest, eRebarSect)
			rbd.lAngle = rbs.lAngle
			' Validation is suspended while copying so Location_Validated does not rebuild head
			' corners from the destination's old size and termination.
			rbd.lLocation.CausesValidation = False
			Vector2d.Assign(rbs.Location, rbd.lLocation)
			rbd.lLocation.CausesValidation = True
			rbd.lMetaScale = rbs.lMetaScale
			' The rest of the copy goes through the partial copy, which also recomputes the
			' derived values.
			AssignPartialHomogeneous(source, dest)
		End Sub
		Public Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
			Dim rbs As eRebarSect = DirectCast(source, eRebarSect)
			Dim rbd As eRebarSect = DirectCast(dest, eRebarSect)
			rbd.lDisplayLocationText = rbs.lDisplayLocationText
			rbd.lDisplaySize = rbs.lDisplaySize
			' Size and termination are copied raw, bypassing the setters' open check and head
			' validation; UpdateSize then corrects any invalid combination.
			rbd.lSize = rbs.lSize
			rbd.lDiameter = rbs.lDiameter
			rbd.diameterMS = rbs.diameterMS
			rbd.lTermination = rbs.lTermination
			UpdateSize(rbd)
			' Running UpdateHead after UpdateSize also clears stale square corners and detaches
			' the handler if UpdateSize reset the termination to None.
			UpdateHead(rbd)
		End Sub
		Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			' The box is a square of side diameterMS around the location without a head, a square
			' of side twice headRadius for circular heads, and the extents of the four corners for
			' square heads.
			If rb.lTermination = TerminationTypeEnum.None Then
				Dim r As Double = rb.diameterMS / 2.0
				With rb.lLocation
					BoundingBox.CalculateExtents(e.BoundingBox,
										 .Item(0) - r, .Item(1) - r, .Item(0) + r, .Item(1) + r, False)
				End With
			Else
				If rb.HeadShape = HeadShapeEnum.Circular Then
					Dim r As Double = rb.headRadius
					With rb.lLocation
						BoundingBox.CalculateExtents(e.BoundingBox,
										 .Item(0) - r, .Item(1) - r, .Item(0) + r, .Item(1) + r, False)
					End With
				Else
					BoundingBox.CalculateExtents(rb.BoundingBox, False, rb.headPoints)
				End If
			End If
		End Sub
		Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			Dim p As PointF = args.TransformPCS.ToPCS(rb.lLocation)
			Dim r As Single = args.TransformPCS.ToPCS(rb.diameterMS) / 2.0!
			' Below one pixel of radius the bar is drawn as a one-pixel line stub at the location,
			' skipping heads and text.
			If r < 1 Then
				Dim p0 As PointF = args.TransformPCS.ToPCS(rb.Location)
				Dim p1 As New PointF(p0.X + 1, p0.Y)
				args.Graphics.DrawLine(args.LinePen, p0, p1)
				Exit Sub
			End If
			If rb.lTermination = TerminationTypeEnum.None Then
				args.Graphics.FillEllipse(args.FillBrush, p.X - r, p.Y - r, 2.0F * r, 2.0F * r)
			Else
				If rb.HeadShape = HeadShapeEnum.Circular Then
					Dim rp As Single = CSng(args.TransformPCS.ToPCS(rb.headRadius))
					args.Graphics.FillEllipse(args.FillBrush, p.X - rp, p.Y - rp, 2.0F * rp, 2.0F * rp)
					' Foreground heads are outlined with the pen; background heads instead fill
					' the bar circle in the pen's colour so it stands out on the head.
					If rb.lTermination = TerminationTypeEnum.Type1HeadForeground OrElse rb.lTermination = TerminationTypeEnum.Type2HeadForeground Then
						args.Graphics.FillEllipse(args.FillBrush, p.X - rp, p.Y - rp, 2.0F * rp, 2.0F * rp)
						args.Graphics.DrawEllipse(args.LinePen, p.X - rp, p.Y - rp, 2.0F * rp, 2.0F * rp)
					Else
						args.Graphics.FillEllipse(args.LinePen.Brush, p.X - r, p.Y - r, 2.0F * r, 2.0F * r)
					End If
				Else
					Dim ps() As PointF = args.TransformPCS.ToPCS(rb.headPoints)
					args.Graphics.FillPolygon(args.FillBrush, ps)
					If rb.lTermination = TerminationTypeEnum.Type1HeadForeground OrElse rb.lTermination = TerminationTypeEnum.Type2HeadForeground Then
						args.Graphics.DrawPolygon(args.LinePen, ps)
					Else
						args.Graphics.FillEllipse(args.LinePen.Brush, p.X - r, p.Y - r, 2.0F * r, 2.0F * r)
					End If
				End If
			End If
			' The bar outline is drawn last, on top of any head fill.
			args.Graphics.DrawEllipse(args.LinePen, p.X - r, p.Y - r, 2.0F * r, 2.0F * r)
			Dim s As String = ""
			' Text is the size as "#5" on its own line, followed by the formatted location when
			' that option is on.
			If rb.lDisplaySize Then s = s & "#" & rb.lSize.ToString & ControlChars.Lf
			If rb.lDisplayLocationText Then
				Dim gs As String = rb.CadPanel.LengthFormatTracking.GetFormattedString(rb.lLocation)
				s = s & gs
			End If
			If s <> "" Then TextStyle.DrawText(rb, s, CadPanel.TextStyleDictionary.GeometricalProperties, rb.Location, 0, args, MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
		End Sub
		Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
			Return New eRebarSect(eLst)
		End Function
		Public Function IsRedundant(ByVal baseEnt As eEntity, ByVal redundantEnt As eEntity, ByVal fuzz As Double) As Boolean Implements IcRedundant.IsRedundant
			Dim rbb As eRebarSect = DirectCast(baseEnt, eRebarSect)
			Dim rbr As eRebarSect = DirectCast(redundantEnt, eRebarSect)
			' Two sections count as redundant when their locations agree within fuzz, whatever
			' their size or head.
			IsRedundant = Vector2d.Eq(rbb.lLocation, rbr.lLocation, fuzz)
		End Function
		Public Sub New(ByVal cp As CadPanel)
			MyBase.New(cp, "RebarSect")
		End Sub
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			Dim pts() As Vector2d = Nothing
			With rb
				' A segment selects the bar when it meets the bar circle, otherwise the head
				' circle or any side of the square head.
				If Vector2d.Intersection(point0, point1, .lLocation, .diameterMS / 2.0, OnSegmentOptionEnum.IncludingEnds, pts, 0.000001) = IntersectionResult.Point Then Return True
				If rb.lTermination = TerminationTypeEnum.None Then Return False
				If rb.HeadShape = HeadShapeEnum.Circular Then
					pts = Nothing
					Return Vector2d.Intersection(point0, point1, .lLocation, .headRadius, OnSegmentOptionEnum.IncludingEnds, pts, 0.000001) = IntersectionResult.Point
				Else
					Dim ps() As Vector2d = rb.headPoints
					' Sides 0-1, 1-2 and 2-3 are tested in the loop; the closing side 3-0 follows
					' separately.
					For i As Integer = 0 To ps.Length - 2
						Dim pt As Vector2d = Nothing
						If Vector2d.Intersection(ps(i), ps(i + 1), OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, pt, 0.000001) = IntersectionResult.Point Then Return True
					Next
					Dim ptLast As Vector2d = Nothing
					If Vector2d.Intersection(ps(3), ps(0), OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, ptLast, 0.000001) = IntersectionResult.Point Then Return True
				End If
			End With
			Return False
		End Function
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			' Example: diameterMS 0.625 and pick radius 0.1 select any point within 0.4125 of the
			' location.
			If Vector2d.Distance(point, rb.Location) <= radius + rb.diameterMS / 2.0 Then Return True
			If rb.lTermination = TerminationTypeEnum.None Then Return False
			If rb.HeadShape = HeadShapeEnum.Circular Then
				Dim ptOnCircle As Vector2d = Nothing
				Return Vector2d.OnCircle(point, rb.lLocation, rb.headRadius, ptOnCircle, radius)
			Else
				Dim ps() As Vector2d = rb.headPoints
				For i As Integer = 0 To ps.Length - 2
					If Vector2d.OnSegment(point, ps(i), ps(i + 1), radius) Then Return True
				Next
				If Vector2d.OnSegment(point, ps(3), ps(0), radius) Then Return True
			End If
			Return False
		End Function
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			' Tests the location point, then the bar circle, then the head, in that order.
			If Box.Contains(b, crossing, New Vector2d() {rb.Location}) Then Return True
			If Box.Contains(b, rb.Location, rb.diameterMS / 2.0, crossing) Then Return True
			If rb.lTermination = TerminationTypeEnum.None Then Return False
			If rb.HeadShape = HeadShapeEnum.Circular Then
				Return Box.Contains(b, rb.lLocation, rb.headRadius, crossing)
			Else
				If Box.Contains(b, rb.headPoints, crossing) Then Return True
				' Tests corners 3 and 0 as a pair, the closing side of the square.
				If Box.Contains(b, crossing, New Vector2d() {rb.headPoints(3), rb.headPoints(0)}) Then Return True
			End If
			Return False
		End Function
		Private Overloads Function Snap(ByVal c As eRebarSect, ByVal sc As SnapConstraint, ByVal radius As Double) As Boolean
			' Open entities are being edited and offer no snaps.
			If c.IsOpen Then Return False
			Dim ptOnCircle As Vector2d = Nothing
			Dim pts() As Vector2d = Nothing
			' The pick point must lie within the pick radius of this circle; otherwise no snap is
			' offered.
			If Not Vector2d.OnCircle(sc.PointToConstrain, c.lLocation, radius, ptOnCircle, sc.PickRadius) Then Return False
			For Each flag As SnapFlagsEnum In sc.FlagsList
				Dim pt As Vector2d = sc.PointToConstrain.Clone
				Select Case flag
					Case SnapFlagsEnum.Center, SnapFlagsEnum.Insertion
						Vector2d.Assign(c.lLocation, pt)
						sc.SnapSets.Add(New SnapSet(sc, flag, pt, c))
					' A circle has no end points or midpoints, so these flags add nothing.
					Case SnapFlagsEnum.EndPoint
					Case SnapFlagsEnum.Midpoint
					Case SnapFlagsEnum.Nearest
							Vector2d.Assign(ptOnCircle, pt)
							sc.SnapSets.Add(New SnapSet(sc, flag, pt, c))
					Case SnapFlagsEnum.Perpendicular
							If Not sc.BasePoint Is Nothing Then
								' Of the nearest and farthest circle points from the base point,
								' the one closer to the pick point is used, and it is dropped if
								' it equals the base point.
								Dim p1 As Vector2d = Vector2d.Nearest(sc.BasePoint, c.lLocation, radius)
								Dim p2 As Vector2d = Vector2d.Farthest(sc.BasePoint, c.lLocation, radius)
								pt = Vector2d.Closest(pt, p1, p2)
								If Not Vector2d.Eq(pt, sc.BasePoint, 0) Then
									sc.SnapSets.Add(New SnapSet(sc, flag, pt, c))
								End If
							End If
					Case SnapFlagsEnum.Quadrant
							Vector2d.Assign(eCircle.cCircle.GetClosestQuadrant(c.lLocation, radius, pt), pt)
							sc.SnapSets.Add(New SnapSet(sc, flag, pt, c))
					Case SnapFlagsEnum.Intersection
						' Intersection snaps take two picks: the first stores this circle in
						' IntersectionArgs, and a later pick on another segment intersects with it
						' and keeps the hit closest to the pick point.
						If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
							sc.IntersectionArgs.SetCircleArgs(sc, c, ptOnCircle, c.lLocation, radius)
						Else
							Dim ptIntersection As IntersectionResult
							Select Case sc.IntersectionArgs.SegmentType
								Case IntersectionArgs.SegmentTypeEnum.Arc
									ptIntersection = Vector2d.Intersection(c.lLocation, radius, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, _
										sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, pts, 0.000001, 0.000001)
								Case IntersectionArgs.SegmentTypeEnum.Circle
									ptIntersection = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, c.lLocation, radius, pts, 0.000001)
								Case IntersectionArgs.SegmentTypeEnum.Line
									ptIntersection = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, c.lLocation, radius, sc.IntersectionArgs.OnSegmentOption, pts, 0.000001)
							End Select
							If ptIntersection = IntersectionResult.Point Then
								Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pts), pt)
								sc.SnapSets.Add(New SnapSet(sc, flag, pt, c))
							End If
						End If
				End Select
			Next
			' Returns True once the pick lies on the circle, even if no flag added a snap set.
			Return True
		End Function
		Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
			If e.IsOpen Then Return False
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			' Tries the bar circle first; the head is only tried when the bar gives no hit.
			If Snap(rb, sc, rb.diameterMS / 2.0) Then Return True
			If rb.HeadShape = HeadShapeEnum.None Then Return False
			If rb.HeadShape = HeadShapeEnum.Circular Then
				If Snap(rb, sc, rb.headRadius) Then Return True
				Return False
			End If
			Dim ptOnCircle As Vector2d = Nothing
			Dim pts() As Vector2d = Nothing
			' Corner 0 is repeated at the end so edge n to n+1 covers all four sides.
			Dim ps() As Vector2d = New Vector2d() {rb.headPoints(0), rb.headPoints(1), rb.headPoints(2), rb.headPoints(3), rb.headPoints(0)}
			Dim a As ArcData = Nothing
			Dim found As Boolean
			Dim n As Integer
			' After Exit For, n identifies the edge that was picked, and the flag cases below use
			' edge n to n+1. The first corner is repeated at the end, so edge 3-0 is searched too.
			For n = 0 To ps.Length - 2
				If Vector2d.OnSegment(sc.PointToConstrain, ps(n), ps(n + 1), ptOnCircle, sc.PickRadius) Then
					found = True
					Exit For
				End If
			Next
			If Not found Then Return False
			For Each flag As SnapFlagsEnum In sc.FlagsList
				Dim pt As Vector2d = sc.PointToConstrain.Clone
				Select Case flag
					Case SnapFlagsEnum.Center, SnapFlagsEnum.Insertion
						Vector2d.Assign(rb.Location, pt)
						' Center and Insertion picks on a square head are both reported as
						' Insertion at the bar location.
						sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, pt, rb))
					Case SnapFlagsEnum.EndPoint
							' Snaps to whichever end of the picked side is closer to the pick
							' point.
							Vector2d.Assign(Vector2d.Closest(pt, ps(n), ps(n + 1)), pt)
							sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
					Case SnapFlagsEnum.Midpoint
							Vector2d.Assign(Vector2d.InterpolatedPoint(ps(n), ps(n + 1), 0.5), pt)
							sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
					Case SnapFlagsEnum.Nearest
							Vector2d.Assign(ptOnCircle, pt)
							sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
					Case SnapFlagsEnum.Perpendicular
							If Not sc.BasePoint Is Nothing Then
								' Uses the foot of the perpendicular from the base point on the
								' side's extended line, dropped if it equals the base point.
								pt = Vector2d.Nearest(sc.BasePoint, ps(n), ps(n + 1), OnSegmentOptionEnum.Extend)
								If Not Vector2d.Eq(pt, sc.BasePoint, 0) Then
									sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
								End If
							End If
					Case SnapFlagsEnum.Intersection
						If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
							' Stores the picked side as an extended line for a later intersection
							' pick.
							sc.IntersectionArgs.SetLineArgs(sc, rb, ptOnCircle, ps(n), ps(n + 1), OnSegmentOptionEnum.Extend)
						Else
							Select Case sc.IntersectionArgs.SegmentType
								Case IntersectionArgs.SegmentTypeEnum.Arc
									If Vector2d.Intersection(ps(n), ps(n + 1), OnSegmentOptionEnum.Extend, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, _
										  sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, pts, 0.000001, 0.000001) = IntersectionResult.Point Then
										Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pts), pt)
										sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
									End If
								Case IntersectionArgs.SegmentTypeEnum.Circle
									If Vector2d.Intersection(ps(n), ps(n + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, pts, 0.000001) = IntersectionResult.Point Then
										Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pts), pt)
										sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
									End If
								Case IntersectionArgs.SegmentTypeEnum.Line
									If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, ps(n), ps(n + 1), OnSegmentOptionEnum.Extend, pt, 0.000001) = IntersectionResult.Point Then
										sc.SnapSets.Add(New SnapSet(sc, flag, pt, rb))
									End If
							End Select
						End If
				End Select
			Next
			Return True
		End Function
		Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
			Get
				Return lIOPropertyNames
			End Get
		End Property
		Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
		End Sub
		Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
			ReadClassSpecificData = True
		End Function
		Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As TextWriter, ByVal ioContext As IOContextEnum)
		End Sub
		''' <summary>
		''' These are the properties exchanged by name. Angle orients a square head.
		''' </summary>
		Private ReadOnly lIOPropertyNames() As String = New String() {"Location", "Angle", "Size", "DisplayLocationText", "DisplaySize", "MetaScale", "Termination"}
		Protected Friend Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
		End Sub
		Protected Friend Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
		End Sub
		Public Overrides Sub Mirror(ByVal parent As IeEntity, child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
			Dim rb As eRebarSect = DirectCast(parent, eRebarSect)
			Dim rbc As eRebarSect = DirectCast(child, eRebarSect)
			Dim ploc As Vector2d = Vector2d.GetMirrored(rb.lLocation, point0, point1)
			' A point one unit along the bar's angle is mirrored with the location, and the new
			' angle is read from the mirrored pair.
			Dim p1 As New Vector2d(Math.Cos(rb.lAngle) + rb.lLocation(0), Math.Sin(rb.lAngle) + rb.lLocation(1))
			Vector2d.Mirror(p1, point0, point1)
			Vector2d.Assign(ploc, rbc.lLocation)
			' The Angle setter throws unless the child is open, so Mirror, Rotate and Transform
			' require an open child; it also rebuilds the head.
			rbc.Angle = Vector2d.Angle(p1 - ploc)
		End Sub
		Public Overrides Sub Rotate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal centerPoint As Vector2d, ByVal angle As Double)
			Dim rb As eRebarSect = DirectCast(parent, eRebarSect)
			Dim rbc As eRebarSect = DirectCast(child, eRebarSect)
			Dim tmpv As Vector2d = Vector2d.GetRotated(rb.lLocation, centerPoint, angle)
			Vector2d.Assign(tmpv, rbc.lLocation)
			' Example: angle 0 rotated by π/2 radians gives π/2, turning a square head with the
			' bar.
			rbc.Angle = rb.lAngle + angle
		End Sub
		Public Overrides Sub Rotate(selectedParentGrips As IList(Of Grip), child As IeEntity, centerPoint As Vector2d, angle As Double)
			' With no grips there is nothing to rotate; otherwise the first grip's entity serves
			' as the parent.
			If selectedParentGrips.Count = 0 Then Exit Sub
			Rotate(selectedParentGrips(0).Entity, child, centerPoint, angle)
		End Sub
		Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
			Dim rb As eRebarSect = DirectCast(e, eRebarSect)
			If inverse Then
				' Inverse transforms divide by the scale so that applying forward then inverse
				' restores MetaScale and diameterMS.
				rb.lMetaScale /= tp.Scale
				rb.diameterMS /= tp.Scale
			Else
				rb.lMetaScale *= tp.Scale
				rb.diameterMS *= tp.Scale
			End If
			Dim lm As Matrix
			If inverse Then lm = tp.MatrixInv Else lm = tp.Matrix
			Dim ploc As Vector2d = Vector2d.GetTransformed(rb.lLocation, lm)
			' Example: location (2, 3), angle 0 gives p1 = (3, 3); after a quarter turn about the
			' origin these become (-3, 2) and (-3, 3), so the new angle is that of (0, 1), π/2.
			Dim p1 As New Vector2d(Math.Cos(rb.lAngle) + rb.lLocation(0), Math.Sin(rb.lAngle) + rb.lLocation(1))
			Vector2d.Transform(p1, lm)
			Vector2d.Assign(ploc, rb.lLocation)
			rb.Angle = Vector2d.Angle(p1 - ploc)
		End Sub
	End Class
#End Region
	Public Enum HeadShapeEnum
		None = 0
		''' <summary>
		''' Derived by HeadShape from the termination and headRadius, never stored.
		''' </summary>
		Circular = 1
		Square = 2
	End Enum
	Public Enum TerminationTypeEnum
		None = 0
		''' <summary>
		''' Foreground terminations outline the head with the pen; Background ones fill the bar
		''' circle with the pen's colour instead.
		''' </summary>
		Type1HeadBackground = 1
		Type1HeadForeground = 2
		Type2HeadBackground = 3
		Type2HeadForeground = 4
	End Enum
End Class
