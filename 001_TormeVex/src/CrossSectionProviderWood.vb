' Supplies wood beam cross sections to the drawing code. The constructor fills the name list from
' the "Name" column of a bundled table. GetShapes turns a named row into closed outline shapes and
' a bounding box. Each name's dimensions are read once through
' CrossSectionProperties.ReadProperties, converted from inches into panel units, and cached per
' instance. I-joist types (TJI, Red, SSI) become three interlocking pieces, while every other type
' becomes one rectangle.
Imports MainClassLibrary

Public Class CrossSectionProviderWood
	Inherits CrossSectionProvider

	Public Overrides ReadOnly Property Name() As String
		Get
			Return "Wood"
		End Get
	End Property

	Public Overrides ReadOnly Property HatchPattern() As HatchPatternEnum
		Get
			Return HatchPatternEnum.Wood
		End Get
	End Property

	Public Overrides ReadOnly Property HatchAngle() As Double
		Get
			Return 0
		End Get
	End Property

	Public Overrides ReadOnly Property ProviderID As Integer
		Get
			Return 1
		End Get
	End Property

	Public Overrides ReadOnly Property SupportsDrawSmall As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Keyed by the exact name string. Only successful reads are added, so a name that is not found
	''' is looked up in the table again on every call.
	''' </summary>
	Private cache As New Dictionary(Of String, CrossSectionProperties)
	''' <summary>
	''' Read both by the constructor and by ReadProperties through csp.tblRes.
	''' </summary>
	Private tblRes As New IO1.TableResource("ShapesWood.txt")

	''' <summary>
	''' Returns False before touching fills, bb or crossSectionProps when the name has no table row;
	''' holes is never assigned. Shapes span x from 0 to b_f and y from 0 to d, with the top flange
	''' at y = 0.
	''' </summary>
	Public Overrides Function GetShapes(crossSectionName As String, eLst As EntityList, ByRef fills() As IeMeshableShape, ByRef holes() As IeMeshableShape, ByRef bb As BoundingBox, ByRef crossSectionProps As Object) As Boolean
		Dim props As CrossSectionProperties
		If cache.ContainsKey(crossSectionName) Then
			props = cache(crossSectionName)
		Else
			If Not CrossSectionProperties.ReadProperties(Me, crossSectionName, props, "") Then
				Return False
			End If
			cache.Add(crossSectionName, props)
		End If
		crossSectionProps = props

		Select Case props.Type
			Case CrossSectionTypeEnum.TJI, CrossSectionTypeEnum.Red, CrossSectionTypeEnum.SSI
				Dim pnts As New List(Of Vector2d)
				Dim pnt As New Vector2d
				' Three slots: top flange, bottom flange, web.
				ReDim fills(2)
				' ---------------- TOP
				' Top FLANGE'boven
				pnt.SetValues(0, 0)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, 0)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, props.t_f)
				pnts.Add(pnt.Clone, False)
				' lower part web
				pnt.SetValues(props.b_f / 2 + props.t_w / 2, props.t_f)
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) -= props.t_f / 3
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.6
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) += props.t_f / 3
				pnts.Add(pnt.Clone, False)
				'left
				pnt.SetValues(0, props.t_f)
				pnts.Add(pnt.Clone, False)

				Dim top As New eShape(eLst)
				top.Open()
				top.AddPointRange(pnts)
				top.HatchPattern = HatchPatternEnum.None
				top.Close("")
				fills(0) = top

				' ---------------- BOTTOM
				pnts.Clear()
				'  bottom 
				pnt.SetValues(0, props.d)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, props.d)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, props.d - props.t_f)
				pnts.Add(pnt.Clone, False)
				'  upper part web
				pnt.SetValues(props.b_f / 2 + props.t_w / 2, props.d - props.t_f)
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) += props.t_f / 3
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.6
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) -= props.t_f / 3
				pnts.Add(pnt.Clone, False)
				'left
				pnt.SetValues(0, props.d - props.t_f)
				pnts.Add(pnt.Clone, False)

				Dim bottom As New eShape(eLst)
				bottom.Open()
				bottom.AddPointRange(pnts)
				bottom.HatchPattern = HatchPatternEnum.None
				bottom.Close("")
				fills(1) = bottom

				' ---------------- web
				pnts.Clear()
				' witout lowerpart
				pnt.SetValues((props.b_f / 2) - (props.t_w / 2), props.t_f)
				pnts.Add(pnt.Clone, False)
				pnt(0) += props.t_w * 0.2
				pnt(1) -= props.t_f / 3
				pnts.Add(pnt.Clone, False)
				pnt(0) += props.t_w * 0.6
				pnts.Add(pnt.Clone, False)
				pnt(0) += props.t_w * 0.2
				pnt(1) += props.t_f / 3
				pnts.Add(pnt.Clone, False)

				' upper part
				pnt.SetValues(props.b_f / 2 + props.t_w / 2, props.d - props.t_f)
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) += props.t_f / 3
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.6
				pnts.Add(pnt.Clone, False)
				pnt(0) -= props.t_w * 0.2
				pnt(1) -= props.t_f / 3
				pnts.Add(pnt.Clone, False)

				Dim web As New eShape(eLst)
				web.Open()
				web.AddPointRange(pnts)
				web.HatchPattern = HatchPatternEnum.None
				web.Close("")
				fills(2) = web
			' Solid sections are a plain rectangle b_f wide and d deep.
			Case Else
				Dim pnts As New List(Of Vector2d)
				Dim pnt As New Vector2d
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, 0)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(props.b_f, props.d)
				pnts.Add(pnt.Clone, False)
				pnt.SetValues(0, props.d)
				pnts.Add(pnt.Clone, False)
				'beam
				Dim beam As New eShape(eLst)
				beam.Open()
				beam.AddPointRange(pnts)
				beam.HatchPattern = HatchPatternEnum.None
				beam.Close("")
				' Replaces fills with a one-element array.
				fills = New IeMeshableShape() {beam}
		End Select
		' The same b_f by d envelope serves both branches.
		bb = New BoundingBox(New Vector2d(0, 0), props.b_f, props.d)
		Return True
	End Function

	Public Sub New(cp As CadPanel)
		MyBase.New(cp)
		For Each csName As String In tblRes.EnumerateColumn("Name")
			lCrossSectionNames.Add(csName, False)
		Next
	End Sub

	''' <summary>
	''' Always False, in line with SupportsDrawSmall.
	''' </summary>
	Public Overrides Function ShouldDrawSmall(viewScale As Double) As Boolean
		Return False
	End Function

	''' <summary>
	''' Matched by member name against the table's "Type" text, so a new table type needs a member
	''' here or Enum.Parse throws.
	''' </summary>
	Public Enum CrossSectionTypeEnum
		Sawn
		GluLam
		TJI
		Red
		SSI
		LSL
		LVL
		PSL
	End Enum

	''' <summary>
	''' Immutable once built, and only ReadProperties can create one.
	''' </summary>
	Public Class CrossSectionProperties
		Private lType As CrossSectionTypeEnum
		Private lName As String
		Private ld As Double
		Private lt_w As Double
		Private lb_f As Double
		Private lt_f As Double

		Public ReadOnly Property Type() As CrossSectionTypeEnum
			Get
				Return lType
			End Get
		End Property
		Public ReadOnly Property Name() As String
			Get
				Return lName
			End Get
		End Property
		Public ReadOnly Property d As Double
			Get
				Return ld
			End Get
		End Property
		Public ReadOnly Property t_w As Double
			Get
				Return lt_w
			End Get
		End Property
		Public ReadOnly Property b_f As Double
			Get
				Return lb_f
			End Get
		End Property
		Public ReadOnly Property t_f As Double
			Get
				Return lt_f
			End Get
		End Property

		''' <summary>
		''' Only a missing row gives False with errorMsg. Bad numbers or an unknown type throw
		''' instead.
		''' </summary>
		Friend Shared Function ReadProperties(csp As CrossSectionProviderWood, crossSectionName As String, ByRef retProps As CrossSectionProperties, ByRef errorMsg As String) As Boolean
			Dim row As IO1.TableResource.Row = Nothing
			If Not csp.tblRes.GetRow("Name", crossSectionName, row, errorMsg) Then
				errorMsg = "Shape '" + crossSectionName + "' not found."
				Return False
			End If

			retProps = New CrossSectionProperties
			' Factor for one inch in the panel's length unit, e.g. 25.4 if the panel works in
			' millimetres. Every table dimension is stored in inches.
			Dim mult As Double = csp.CadPanel.Convert(1.0, "in", CadPanel.UnitsEnum.Length)
			retProps.lType = [Enum].Parse(GetType(CrossSectionTypeEnum), row.Value("Type"))
			retProps.lName = row.Value("Name")
			' Invariant culture makes "1.5" parse the same on any system locale.
			retProps.ld = Double.Parse(row.Value("d"), Globalization.CultureInfo.InvariantCulture) * mult
			retProps.lt_w = Double.Parse(row.Value("t_w"), Globalization.CultureInfo.InvariantCulture) * mult
			retProps.lb_f = Double.Parse(row.Value("b_f"), Globalization.CultureInfo.InvariantCulture) * mult
			retProps.lt_f = Double.Parse(row.Value("t_f"), Globalization.CultureInfo.InvariantCulture) * mult

			Return True
		End Function

		Private Sub New()
		End Sub
		Public Overrides Function ToString() As String
			Return Name
		End Function
	End Class
End Class
