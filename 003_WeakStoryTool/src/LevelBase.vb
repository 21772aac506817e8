' Abstract base for one building story: it holds the story height, the floor's unit weight and the
' weight derived from it, a shearwall dictionary, an outline shape, and per-backbone-type tables
' of strengths, centers of strength and eccentricities that subclasses fill in CalculateBackbones.
' Events drive it: shearwall list changes, wall height changes, changes to the walls of the level
' above, the building's torsional rotation changes and the shape's Closed event each lead to max
' wall height, weight or status being recomputed. UpdateStatusLocal validates and clears the
' backbone tables, so the next Analyze call rebuilds them. ReadSpecialData and WriteSpecialData
' store the outline as a point count followed by one line per point.
Imports System.IO
Imports TormeVex
Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework
Imports MainClassLibrary.DataTypes

Public MustInherit Class LevelBase
	Inherits ComponentBase

#Region " Private Vars "

	Private lBuilding As DocumentForm
	''' <summary>
	''' Outline of the floor; a Bottom level's outline is instead rebuilt from its walls' bounding
	''' box whenever the wall list changes.
	''' </summary>
	Private lCadShape As eLevel
	Private lColorScheme As HueEnum
	Private lEntityUIState As EntityUIState
	Private lHasCenterOfStrength As Boolean
	Private lIndex As Integer
	Private lIsActive As Boolean
	Private lLevelType As LevelTypeEnum
	Private lMaxWallHeight As Double
	Private lShearwalls As ShearwallDictionary
	''' <summary>
	''' Inches; 108 in is a 9 ft story.
	''' </summary>
	Private lStoryHeight As Double = 108
	''' <summary>
	''' Pounds per square foot of floor area; CalculateWeight turns it into kips.
	''' </summary>
	Private lUnitWeight As Double = 35
	''' <summary>
	''' Kips, computed only by CalculateWeight, or copied by Match.
	''' </summary>
	Private lWeight As Double
	Private lWeightAbove As Double

#End Region

#Region " Events "

	Public Event MaxWallHeightChanged As EventHandler
	Public Event ShapeChanged As ObjectChangedEventHandler
	Public Event StoryHeightChanged As EventHandler
	Public Event WeightChanged As EventHandler

#End Region

#Region " Protected Vars "

	''' <summary>
	''' Keys are set once by InitializeBackboneData from the subclass's GetBackboneTypes; subclasses
	''' fill the values in CalculateBackbones.
	''' </summary>
	Protected lBackbones As New Dictionary(Of BackboneTypeEnum, BackboneCurve)
	Protected lCentersOfStrength As New Dictionary(Of BackboneTypeEnum, Vector2d)
	Protected lDeformations As New Dictionary(Of BackboneTypeEnum, Double)
	Protected lEccentricities As New Dictionary(Of BackboneTypeEnum, Vector2d)
	Protected lEccentricitiesAbs As New Dictionary(Of BackboneTypeEnum, Vector2d)
	Protected lStrengths As New Dictionary(Of BackboneTypeEnum, Double)

#End Region

#Region " Private Vars "

	''' <summary>
	''' Caches whether CalculateBackbones succeeded since the last ResetBackboneData, so Analyze
	''' does not recompute.
	''' </summary>
	Private hasBackboneData As Boolean
	''' <summary>
	''' Re-entrancy guard for Shearwalls_ListChanged, which edits the shape and calls the base
	''' handler while the list event is still being handled.
	''' </summary>
	Private ignoreShearwalListChanged As Boolean
	''' <summary>
	''' Set by Shape_Closed so torsional-rotation notifications raised during a shape update do not
	''' re-run UpdateStatus.
	''' </summary>
	Private ignoreTorsionalBackboneChange As Boolean
	Private lLevelAbove As UpperLevel

#End Region

#Region " Properties "

	Public ReadOnly Property Building As DocumentForm
		Get
			Return Me.lBuilding
		End Get
	End Property

	Public Property CadShape As eLevel
		Get
			Return Me.lCadShape
		End Get
		Set(ByVal value As eLevel)

			' Detaching the old shape: the Closed handler is removed first, and the shape is
			' opened only if it was closed, then closed again, so its open state ends as it was
			' found.
			If Not Me.lCadShape Is Nothing Then

				Dim wasOpen As Boolean

				RemoveHandler Me.lCadShape.Closed, AddressOf Me.Shape_Closed

				wasOpen = Me.lCadShape.IsOpen
				If Not wasOpen Then Me.lCadShape.Open()
				Me.lCadShape.Level = Nothing
				If Not wasOpen Then Me.lCadShape.Close()

			End If

			Me.lCadShape = value

			' Attaching the new shape follows the same open/close pattern; the Closed handler is
			' added only after this Close, so the setter's own edits do not call back into
			' Shape_Closed.
			If Not Me.lCadShape Is Nothing Then

				Dim wasOpen As Boolean

				wasOpen = Me.lCadShape.IsOpen
				If Not wasOpen Then Me.lCadShape.Open()
				Me.lCadShape.Level = Me
				Me.lCadShape.EntityUIState = Me.lEntityUIState
				If Not wasOpen Then Me.lCadShape.Close()

				AddHandler Me.lCadShape.Closed, AddressOf Me.Shape_Closed

			End If

			' OnShapeChanged recomputes Weight from the new shape's area before ShapeChanged is
			' raised, so listeners see the updated weight.
			Me.OnShapeChanged(New ObjectChangedEventArgs(Me.lCadShape, "<Assigned to Level>"))
			Me.OnChanged(New ObjectChangedEventArgs(Me, "CadShape"))

		End Set
	End Property

	<Units("in")>
	Public ReadOnly Property CenterOfStrength As Vector2d
		Get
			Dim bt As BackboneTypeEnum
			' The retrofitted center of strength is used only for a Bottom level viewed
			' AfterRetrofit; every other case reads the Original entry.
			If Me.Building.CadPanel.ViewMode = ViewModeEnum.AfterRetrofit AndAlso Me.lLevelType = LevelTypeEnum.Bottom Then
				bt = BackboneTypeEnum.Retrofitted
			Else
				bt = BackboneTypeEnum.Original
			End If
			Return Me.lCentersOfStrength(bt)
		End Get
	End Property

	<Units("in")>
	Public ReadOnly Property CenterOfStrength(ByVal flag As BackboneTypeEnum) As Vector2d
		Get
			' The flag must be one of the cosTypes keys returned by GetBackboneTypes; any other
			' key makes the dictionary throw KeyNotFoundException.
			Return Me.lCentersOfStrength(flag)
		End Get
	End Property

	Public Property ColorScheme As HueEnum
		Get
			Return Me.lColorScheme
		End Get
		Set(ByVal value As HueEnum)
			Me.lColorScheme = value
			Me.OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
		End Set
	End Property

	<Units("in")>
	Public ReadOnly Property Eccentricity As Vector2d
		Get
			Dim bt As BackboneTypeEnum
			' Unlike CenterOfStrength, this picks the Retrofitted entry for any level type when
			' the view is AfterRetrofit, so that key must exist in cosTypes.
			If Me.Building.CadPanel.ViewMode = ViewModeEnum.AfterRetrofit Then
				bt = BackboneTypeEnum.Retrofitted
			Else
				bt = BackboneTypeEnum.Original
			End If
			Return Me.lEccentricities(bt)
		End Get
	End Property

	<Units("in")>
	Public ReadOnly Property Eccentricity(ByVal flag As BackboneTypeEnum) As Vector2d
		Get
			Return Me.lEccentricities(flag)
		End Get
	End Property

	<Units("in")>
	Public ReadOnly Property EccentricityAbs As Vector2d
		Get
			Dim bt As BackboneTypeEnum
			If Me.Building.CadPanel.ViewMode = ViewModeEnum.AfterRetrofit Then
				bt = BackboneTypeEnum.Retrofitted
			Else
				bt = BackboneTypeEnum.Original
			End If
			Return Me.lEccentricitiesAbs(bt)
		End Get
	End Property

	<Units("in")>
	Public ReadOnly Property EccentricityAbs(ByVal flag As BackboneTypeEnum) As Vector2d
		Get
			Return Me.lEccentricitiesAbs(flag)
		End Get
	End Property

	Public Property EntityUIState As EntityUIState
		Get
			Return Me.lEntityUIState
		End Get
		Friend Set(ByVal value As EntityUIState)
			Me.lEntityUIState = value
		End Set
	End Property

	Public Property HasCenterOfStrength As Boolean
		Get
			Return Me.lHasCenterOfStrength
		End Get
		Protected Set(ByVal value As Boolean)
			Me.lHasCenterOfStrength = value
		End Set
	End Property

	Public Property Index As Integer
		Get
			Return Me.lIndex
		End Get
		Set(ByVal value As Integer)
			Me.lIndex = value
			' Status depends on the level's position, so changing the index re-runs UpdateStatus.
			Me.UpdateStatus()
		End Set
	End Property

	Public Property IsActive() As Boolean
		Get
			Return Me.lIsActive
		End Get
		Set(ByVal value As Boolean)
			Me.lIsActive = value
		End Set
	End Property

	Public Property LevelAbove As UpperLevel
		Get
			Return Me.lLevelAbove
		End Get
		Set(ByVal value As UpperLevel)

			' Moves the ListChanged1 subscription from the old upper level's walls to the new
			' one's, so wall changes above re-validate this level.
			If Not Me.lLevelAbove Is Nothing Then RemoveHandler Me.LevelAbove.Shearwalls.ListChanged1, AddressOf Me.LevelAbove_ShearwallListChanged

			Me.lLevelAbove = value

			If Not Me.lLevelAbove Is Nothing Then AddHandler Me.LevelAbove.Shearwalls.ListChanged1, AddressOf Me.LevelAbove_ShearwallListChanged

		End Set
	End Property

	Public ReadOnly Property LevelsAbove As Integer
		Get
			' With 3 building levels and Index 1 this gives 2; at Index 3 it gives 0.
			Return Me.lBuilding.NumberOfLevels - Me.lIndex
		End Get
	End Property

	Public Property LevelType As LevelTypeEnum
		Get
			Return Me.lLevelType
		End Get
		Set(ByVal value As LevelTypeEnum)
			If Me.lLevelType = value Then Return
			Me.lLevelType = value
			Me.OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
		End Set
	End Property

	<Units("in")>
	Public ReadOnly Property MaxWallHeight As Double
		Get
			Return Me.lMaxWallHeight
		End Get
	End Property

	Public ReadOnly Property Shearwalls As ShearwallDictionary
		Get
			Return Me.lShearwalls
		End Get
	End Property

	''' <summary>
	''' The attribute range is 48 to 216 in; the setter itself only rejects values at or below zero.
	''' </summary>
	<Units("in"), NumericValidationAttributes(UseRangeEnum.Both, 4 * 12, 18 * 12)>
	Public Property StoryHeight As Double
		Get
			Return Me.lStoryHeight
		End Get
		Set(ByVal value As Double)
			If value <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lStoryHeight = value
			' Max wall height is recomputed before StoryHeightChanged is raised, so listeners
			' already see the new maximum; no equality check, so setting the same value still
			' raises both events.
			Me.CalulateMaxWallHeight()
			Me.OnStoryHeightChanged(New EventArgs)
			Me.OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
		End Set
	End Property

	<Units("psf"), NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True)>
	Public Property UnitWeight As Double
		Get
			Return Me.lUnitWeight
		End Get
		Set(ByVal value As Double)

			' Equal values return early, so no recalculation and no Changed event happen.
			If value = Me.lUnitWeight Then Return
			Me.lUnitWeight = value
			Me.CalculateWeight()

			Me.OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
		End Set
	End Property

	<Units("kips")>
	Public ReadOnly Property Weight As Double
		Get
			Return lWeight
		End Get
	End Property

	<Units("kips")>
	Public Property WeightAbove As Double
		Get
			Return Me.lWeightAbove
		End Get
		Friend Set(ByVal value As Double)
			' No event and no recalculation follow a change; readers must fetch the value again.
			If value = Me.lWeightAbove Then Return
			Me.lWeightAbove = value
		End Set
	End Property

#End Region

#Region " Constructors "

	''' <summary>
	''' InitializeBackboneData calls the overridden GetBackboneTypes before the derived constructor
	''' body runs, so overrides must not depend on state set there.
	''' </summary>
	Sub New(ByVal bldg As DocumentForm)

		Me.lBuilding = bldg
		Me.lShearwalls = New ShearwallDictionary(Me)

		LevelBase.InitializeBackboneData(Me)

		' Wall-list and torsional-rotation subscriptions are made after the tables exist, since
		' the handlers call UpdateStatus, which resets those tables.
		AddHandler Me.lShearwalls.ListChanged1, AddressOf Me.Shearwalls_ListChanged
		AddHandler bldg.TorsionalRotationsChanged, AddressOf Building_TorsionalRotationsChanged

		Me.UpdateStatus()

	End Sub

#End Region

#Region " Methods "

	Private Sub Building_TorsionalRotationsChanged(ByVal sender As Object, ByVal e As EventArgs)
		If Me.ignoreTorsionalBackboneChange Then
			Return
		End If
		Me.UpdateStatus()
	End Sub

	Public Function Analyze(ByRef status As String) As Boolean
		If Not Me.hasBackboneData Then
			' status is written only when a calculation actually runs; a cached success leaves it
			' untouched, and a failure is retried on the next call.
			Me.hasBackboneData = Me.CalculateBackbones(status)
		End If
		Return Me.hasBackboneData
	End Function

	Private Sub CalulateMaxWallHeight()
		' The result is the larger of story height and the height of each wall with OverrideHeight
		' set; other walls are ignored. Story 108 with override walls of 120 and 96 gives 120, and
		' an event is raised only if that differs from the previous value.
		Dim mwh As Double

		' Store current max wall height.
		mwh = Me.lMaxWallHeight

		' Start with the story height.
		Me.lMaxWallHeight = Me.lStoryHeight

		' Check to see if any of the walls are taller 
		' than the level.
		For Each sw As eShearwall In Me.Shearwalls
			If sw.OverrideHeight AndAlso sw.Height > Me.lMaxWallHeight Then
				Me.lMaxWallHeight = sw.Height
			End If
		Next

		' See if max wall height changed.
		If Me.lMaxWallHeight <> mwh Then
			RaiseEvent MaxWallHeightChanged(Me, New EventArgs)
		End If
	End Sub

	Private Sub CalculateWeight()

		' Bottom levels keep their weight unchanged; only Middle and Top levels derive it from the
		' shape.
		If Me.lLevelType = LevelTypeEnum.Bottom Then Return

		Dim w As Boolean

		If Me.lCadShape Is Nothing Then
			If Me.lWeight <> 0 Then
				Me.lWeight = 0
				w = True
			End If
		Else
			' Kips = psf / 1000 * area in ft2; with 35 psf and an area converting to 1,000 ft2
			' this is 35 kips. The area is converted from the panel's unit to square feet.
			Dim tmp As Double = Me.lUnitWeight / 1000 _
				* Units.Convert(Me.lCadShape.Area, _
					Me.lCadShape.CadPanel.GetUnits(4), Units.GetUnits("ft2"))
			If Me.lWeight <> tmp Then
				Me.lWeight = tmp
				w = True
			End If
		End If
		If w Then RaiseEvent WeightChanged(Me, New EventArgs)

	End Sub

	Friend Shared Function GetLevelBelow(ByVal lev As LevelBase) As LevelBase
		If lev.LevelType = LevelTypeEnum.Bottom Then Return Nothing
		' Index is read as 1-based here: a level at Index 3 returns Levels(1).
		Return lev.Building.Levels(lev.Index - 2)
	End Function

	''' <summary>
	''' Builds a plain-text report with labels padded to 24 characters and value columns to 18. The
	''' rows depend on the level type: Top shows only weight, Bottom shows two columns (before and
	''' after retrofit), and Middle shows floor area and one column of Original values.
	''' </summary>
	Public Shared Function GetEvaluationLog(ByVal lev As LevelBase, Optional ByVal showValidationLog As Boolean = False) As String
		Dim log As String = ""

		log &= "Level: " & lev.Description & vbLf
		log &= "Input Status: " & lev.Status & vbLf
		log &= vbLf

		If showValidationLog AndAlso Not lev.IsValid Then
			log &= "Validation Log: " & vbLf & lev.ValidationLog & vbLf
		End If

		Dim fmt0 As String
		Dim desc As String
		Dim prpt As String
		Dim tit0 As String()
		Dim tit1 As String()
		Dim lb As Integer = 24 ' desc length before units
		Dim lbc As Integer = 18 ' ...between columns (max)
		Dim u As String
		Dim pi As System.Reflection.PropertyInfo
		Dim arr As String()

		If lev.LevelType = LevelTypeEnum.Top Then

			tit0 = {"Weight"}
			tit1 = {"Weight"}
			arr = {"0.0"}

		ElseIf lev.LevelType = LevelTypeEnum.Bottom Then

			' tit0 holds property paths for Reflection.GetFormattedValue, tit1 the printed labels
			' and arr the format for each row; the three arrays are indexed together and must stay
			' the same length.
			tit0 = {"Shearwalls.Count", "WeightAbove", "StoryHeight"}
			tit1 = {"Wall Count", "Weight Above", "Height"}
			arr = {"0", "0.0", "0'-0 0/0"""}

		Else

			tit0 = {"Shearwalls.Count", "Weight", "WeightAbove", "StoryHeight"}
			tit1 = {"Wall Count", "Weight", "Weight Above", "Height"}
			arr = {"0", "0.0", "0.0", "0'-0 0/0"""}

		End If

		For rows As Integer = 0 To tit0.Length - 1

			prpt = tit0(rows)
			desc = tit1(rows)
			fmt0 = arr(rows)

			pi = Nothing
			log &= desc.PadRight(lb) & Reflection.GetFormattedValue(lev, prpt, fmt0, True, pi) & vbLf

		Next

		If lev.LevelType <> LevelTypeEnum.Bottom Then
			If lev.CadShape IsNot Nothing Then
				log &= "Bounding Dimensions".PadRight(lb) _
					& " {" & Units.GetFormattedString(lev.CadShape.BoundingBox.Width, "in", "0'-0 0/0""") _
					& ", " & Units.GetFormattedString(lev.CadShape.BoundingBox.Height, "in", "0'-0 0/0""") & "}" & vbLf
			End If
		End If

		If lev.LevelType = LevelTypeEnum.Bottom Then

			log &= vbLf
			log &= "".PadRight(lb) & "Before Retrofit".PadRight(lbc) & "After Retrofit".PadRight(lbc) & vbLf

			fmt0 = "0'-0 0/0"""

			log &= "Eccentricity".PadRight(lb) _
			& Units.GetFormattedString(lev.EccentricityAbs(BackboneTypeEnum.Original), "in", fmt0).PadRight(lbc) _
			& Units.GetFormattedString(lev.EccentricityAbs(BackboneTypeEnum.Retrofitted), "in", fmt0).PadRight(lbc) & vbLf

			log &= "Center of Strength".PadRight(lb) _
				& Units.GetFormattedString(lev.CenterOfStrength(BackboneTypeEnum.Original), "in", fmt0).PadRight(lbc) _
				& Units.GetFormattedString(lev.CenterOfStrength(BackboneTypeEnum.Retrofitted), "in", fmt0).PadRight(lbc) & vbLf

			For Each flags As BackboneTypeEnum In {BackboneTypeEnum.X, BackboneTypeEnum.Y, _
						BackboneTypeEnum.T, _
			BackboneTypeEnum.AX, BackboneTypeEnum.CX, BackboneTypeEnum.AY, BackboneTypeEnum.CY}

				' T is printed as a torsion strength in kip-in; types with the Ratio bit set are
				' unitless ratios at three decimals; the rest are shears in kips, e.g. X prints
				' "Shear Strength, Vx".
				If flags = BackboneTypeEnum.T Then

					desc = "Torsion Strength, T"
					fmt0 = "#,##0"
					u = " kip-in"

				ElseIf flags And BackboneTypeEnum.Ratio Then

					desc = "Shear Strength, " & flags.ToString
					fmt0 = "0.000"
					u = ""

				Else

					desc = "Shear Strength, V" & flags.ToString.ToLower
					fmt0 = "0.#"
					u = " kips"

				End If

				' The two columns read the strength keys flags + 1 and flags + 2, matching the
				' Before Retrofit and After Retrofit headers.
				log &= desc.PadRight(lb) _
				& (lev.GetStrength(flags + 1).ToString(fmt0) & u).PadRight(lbc) _
				& (lev.GetStrength(flags + 2).ToString(fmt0) & u).PadRight(lbc) & vbLf

			Next

		ElseIf lev.LevelType = LevelTypeEnum.Middle Then

			If lev.CadShape IsNot Nothing Then
				log &= "Floor Area".PadRight(lb) & " " _
					& Units.GetFormattedString(lev.CadShape.Area, Units.GetUnits("in2"), Units.GetUnits("ft2"), "0.0").PadRight(lbc) _
					& vbLf
			End If

			log &= vbLf

			fmt0 = "0'-0 0/0"""

			log &= "Eccentricity".PadRight(lb) _
			& Units.GetFormattedString(lev.EccentricityAbs(BackboneTypeEnum.Original), "in", fmt0).PadRight(lbc) & vbLf

			log &= "Center of Strength".PadRight(lb) _
				& Units.GetFormattedString(lev.CenterOfStrength(BackboneTypeEnum.Original), "in", fmt0).PadRight(lbc) & vbLf

			For Each flags As BackboneTypeEnum In {BackboneTypeEnum.X, BackboneTypeEnum.Y, _
						BackboneTypeEnum.AX, BackboneTypeEnum.CX, BackboneTypeEnum.AY, BackboneTypeEnum.CY}

				If flags = BackboneTypeEnum.T Then

					desc = "Torsion Strength, T"
					fmt0 = "#,##0"
					u = " kip-in"

				ElseIf flags And BackboneTypeEnum.Ratio Then

					desc = "Shear Strength, " & flags.ToString
					fmt0 = "0.000"
					u = ""

				Else

					desc = "Shear Strength, V" & flags.ToString.ToLower
					fmt0 = "0.#"
					u = " kips"

				End If

				' Only the flags + 1 strength is printed, matching the single Original column
				' shown for Middle levels.
				log &= desc.PadRight(lb) _
				& (lev.GetStrength(flags + 1).ToString(fmt0) & u).PadRight(lbc) & vbLf

			Next

		End If

		Return log

	End Function

	Private Sub LevelAbove_ShearwallListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
		' A change to the upper level's walls can change this level's validity, so status is
		' recomputed.
		Me.UpdateStatus()
	End Sub

	''' <summary>
	''' Copies only these six fields directly, bypassing the setters: no events are raised, no
	''' handlers are moved, and the shape's Level still points to whichever level it was assigned
	''' to.
	''' </summary>
	Protected Shared Sub Match(ByVal source As LevelBase, ByVal destination As LevelBase)
		destination.lCadShape = source.lCadShape
		destination.lStoryHeight = source.lStoryHeight
		destination.lIndex = source.lIndex
		destination.lIsActive = source.lIsActive
		destination.lUnitWeight = source.lUnitWeight
		destination.lWeight = source.lWeight
	End Sub
	Protected Overridable Sub OnShapeChanged(ByVal e As ObjectChangedEventArgs)
		Me.CalculateWeight()
		RaiseEvent ShapeChanged(Me, e)
	End Sub

	Protected Overridable Sub OnStoryHeightChanged(ByVal e As EventArgs)
		RaiseEvent StoryHeightChanged(Me, e)
	End Sub

	Private Sub Shape_Closed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
		' A Bottom outline comes from its walls, so closing it is not treated as a shape edit.
		If Me.lLevelType = LevelTypeEnum.Bottom Then Return
		' Suppresses the UpdateStatus call from Building_TorsionalRotationsChanged while the
		' weight is recomputed and ShapeChanged runs; OnChanged follows once the flag is cleared.
		Me.ignoreTorsionalBackboneChange = True
		Me.OnShapeChanged(e)
		Me.ignoreTorsionalBackboneChange = False
		Me.OnChanged(New ObjectChangedEventArgs(Me, "<Shape.Closed>"))
	End Sub

	Private Sub Shearwall_HeightChanged(ByVal sender As Object, ByVal e As EventArgs)
		Dim wall As eShearwall = sender
		If Not wall.OverrideHeight Then Return
		' Growth past the current maximum is applied directly. Otherwise a full recomputation is
		' needed, because this wall may have been the tallest and shrunk.
		If wall.Height > Me.lMaxWallHeight Then
			Me.lMaxWallHeight = wall.Height
			RaiseEvent MaxWallHeightChanged(Me, New EventArgs)
		Else
			Me.CalulateMaxWallHeight()
		End If
	End Sub

	Private Sub Shearwalls_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
		' Nested list notifications raised while this one is handled are ignored, so they are not
		' reprocessed recursively.
		If Me.ignoreShearwalListChanged Then Return
		Me.ignoreShearwalListChanged = True

		If e.ListChangedType = ListChangedType.AddItems Then

			For Each wall As eShearwall In e.ItemsAddedOrRemoved
				' Adding walls can only raise the maximum. A taller wall raises MaxWallHeightChanged
				' here, as the full recalculation further down then finds the maximum unchanged.
				If wall.OverrideHeight AndAlso wall.Height > Me.lMaxWallHeight Then
					Me.lMaxWallHeight = wall.Height
					RaiseEvent MaxWallHeightChanged(Me, New EventArgs)
				End If
				AddHandler wall.HeightChanged, AddressOf Me.Shearwall_HeightChanged
			Next

		ElseIf e.ListChangedType = ListChangedType.RemoveItems Then

			For Each wall As eShearwall In e.ItemsAddedOrRemoved
				' Unhooking removed walls keeps them from updating this level's max height after
				' they leave the list.
				RemoveHandler wall.HeightChanged, AddressOf Me.Shearwall_HeightChanged
			Next

		ElseIf e.ListChangedType = ListChangedType.ReplaceItem Then

			Dim newwall As eShearwall = e.NewReplacingItem
			Dim oldwall As eShearwall = e.OldReplacedItem
			' A replacement is hooked without comparing its height here; the full
			' CalulateMaxWallHeight call below covers it.
			AddHandler newwall.HeightChanged, AddressOf Me.Shearwall_HeightChanged
			RemoveHandler oldwall.HeightChanged, AddressOf Me.Shearwall_HeightChanged

		End If

		' A Bottom level's outline is the bounding box of its walls; it requires lCadShape to be
		' set. The entity list and shape are opened only if closed and are closed again
		' afterwards, restoring their prior state.
		If Me.LevelType = LevelTypeEnum.Bottom Then

			Dim isListopen As Boolean = Me.lCadShape.EntityList.IsOpen
			If Not isListopen Then Me.lCadShape.EntityList.Open()
			Dim isOpen As Boolean = Me.lCadShape.IsOpen
			If Not isOpen Then Me.lCadShape.Open()

			eLevel.ClearPoints(Me.lCadShape)
			Dim bba As New BoundingBox
			BoundingBox.CalculateExtents(bba, False, Me.lShearwalls)
			eLevel.AddPointRange(Me.lCadShape, bba.GetPoints(False))

			If Not isOpen Then Me.lCadShape.Close()
			If Not isListopen Then Me.lCadShape.EntityList.Close()

		End If

		' Runs for every change type, so removals and replacements also lower or raise the
		' maximum.
		Me.CalulateMaxWallHeight()

		MyBase.Dictionary_Changed(sender, e)
		Me.ignoreShearwalListChanged = False

	End Sub

	Protected Overrides Sub UpdateStatusLocal()

		Dim validationCode As Boolean = True

		' Every status update clears the computed backbone data, so any edit forces Analyze to
		' recompute it.
		Me.ResetBackboneData(Me)

		' Check Weight \\
		If Me.lLevelType <> LevelTypeEnum.Bottom AndAlso Me.lWeight = 0 Then
			' Each failed check logs its own line instead of stopping, so the log lists every
			' problem found.
			AddLogLine(Me, "Weight is zero.")
			validationCode = False
		End If

		' Check Shearwalls \\
		If Not Me.lShearwalls.ValidateMembers(False, False, Me.lLevelType = LevelTypeEnum.Top, Nothing) Then
			AddLogLine(Me, "Invalid wall(s).")
			validationCode = False
		End If

		' Check Shape \\
		If Me.lLevelType <> LevelTypeEnum.Bottom AndAlso Me.lCadShape Is Nothing Then
			AddLogLine(Me, "No shape defined.")
			validationCode = False
		ElseIf Me.lLevelType <> LevelTypeEnum.Bottom AndAlso Not Me.lCadShape.IsValid Then
			AddLogLine(Me, "Invalid shape.")
			validationCode = False
		End If

		If Not validationCode Then
			Me.Status = "Invalid"
			Me.lIsValid = False
		Else
			Me.Status = "OK"
			Me.lIsValid = True
		End If

	End Sub

#Region " Filters "

	Public Function GetBackbone(ByVal backboneType As BackboneTypeEnum) As BackboneCurve
		Return Me.lBackbones(backboneType)
	End Function

	Public Function GetStrength(ByVal backboneType As BackboneTypeEnum) As Double
		Return Me.lStrengths(backboneType)
	End Function

#End Region

	''' <summary>
	''' Builds the dictionary keys once per level from the subclass's type groups; a type repeated
	''' within a group would make Add throw.
	''' </summary>
	Private Shared Sub InitializeBackboneData(ByVal lev As LevelBase)

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.backboneAllTypes)
			lev.lBackbones.Add(flags, New BackboneCurve)
		Next

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.cosTypes)
			lev.lCentersOfStrength.Add(flags, New Vector2d)
			lev.lEccentricities.Add(flags, New Vector2d)
			lev.lEccentricitiesAbs.Add(flags, New Vector2d)
		Next

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.deformationTypes)
			lev.lDeformations.Add(flags, 0)
		Next

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.strengthTypes)
			lev.lStrengths.Add(flags, 0)
		Next

	End Sub

	Private Shared Sub ResetBackboneData(ByVal lev As LevelBase)

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.strengthTypes)
			lev.lStrengths(flags) = 0
		Next

		Dim backbone As BackboneCurve
		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.backboneAllTypes)
			backbone = lev.lBackbones(flags)
			' Each backbone has ten points, indices 0 to 9, and both the displacement and the
			' force of each point are zeroed.
			For j As Integer = 0 To 9
				backbone(j) = 0
				backbone.Force(j) = 0
			Next
		Next

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.cosTypes)
			lev.lCentersOfStrength(flags).SetValues(0, 0)
			lev.lEccentricitiesAbs(flags).SetValues(0, 0)
		Next

		For Each flags As BackboneTypeEnum In lev.GetBackboneTypes(BackboneGroupEnum.deformationTypes)
			lev.lDeformations(flags) = 0
		Next

		lev.HasCenterOfStrength = False
		' Clearing this flag makes the next Analyze call run CalculateBackbones again.
		lev.hasBackboneData = False

	End Sub

#Region " Interface "

	''' <summary>
	''' Properties written and read through the generic name = value mechanism; the outline is
	''' stored separately by WriteSpecialData and ReadSpecialData.
	''' </summary>
	Private Shared lIOPropertyNames As String() = _
		{"ColorScheme", "StoryHeight", "UnitWeight"}

	Protected Overrides ReadOnly Property IOPropertyNames As String()
		Get
			Return LevelBase.lIOPropertyNames
		End Get
	End Property

	Public Overrides Sub ReadSpecialData(ByVal sr As MainClassLibrary.IO1.Rdr)

		Dim prpt As String = ""
		Dim val As String = ""
		Dim pc As Integer
		Dim line As String
		Dim cPanel As CadPanel
		Dim e As eLevel

		line = sr.ReadLine

		' Matches the marker WriteSpecialData writes when there is no shape; the level's shape is
		' then left as it is.
		If line = "CadShape = Nothing" Then
			Return
		End If

		cPanel = Me.Building.CadPanel
		e = New eLevel(cPanel.CurrentEntityList)

		Reflection.ParseAssignmentString(line, prpt, val)
		' The assignment line is "PointCount = n"; the n point lines that follow must all be
		' consumed to keep the reader in step.
		pc = Integer.Parse(val)

		' A Bottom level's points are read and discarded, because its outline is rebuilt from its
		' walls; lLevelType must therefore be set before this runs.
		If Me.lLevelType = LevelTypeEnum.Bottom Then

			For i As Integer = 1 To pc
				sr.ReadLine()
			Next

		Else

			Dim polyPoints As New List(Of Vector2d)(New Vector2d() {})

			For i As Integer = 1 To pc
				polyPoints.Add(Vector2d.Parse(sr.ReadLine), False)
			Next

			e.Open()
			eLevel.AddPointRange(e, polyPoints)
			e.Close()

			' The shape is added to the panel's current entity list before assignment, so the
			' CadShape setter links an entity that is already on the panel.
			cPanel.CurrentEntityList.Add(e)
			Me.CadShape = e

		End If

	End Sub

	Public Overrides Sub WriteSpecialData(ByVal sw As StreamWriter)
		If Me.lCadShape Is Nothing Then
			sw.WriteLine("CadShape = Nothing")
		Else

			Dim fmt As String = ""
			Dim polypoints As ReadOnlyList(Of Vector2d) = Me.CadShape.Points

			GetColumnData("", GetType(Vector2d), 0, fmt)
			' The last stored point is not written and the count is reduced to match: 5 stored
			' points give "PointCount = 4" and lines for points 0 to 3.
			sw.WriteLine("PointCount = " & (polypoints.Count - 1).ToString)

			For i As Integer = 0 To polypoints.Count - 2
				sw.WriteLine(polypoints(i).ToString(fmt))
			Next

		End If
	End Sub

#End Region

#End Region

	Public MustOverride Function Clone() As LevelBase
	Protected MustOverride Function CalculateBackbones(ByRef msg As String) As Boolean

	''' <summary>
	''' Supplies the backbone types for each group; the results become the dictionary keys used by
	''' every lookup in this class.
	''' </summary>
	Protected MustOverride Function GetBackboneTypes(ByVal group As BackboneGroupEnum) As BackboneTypeEnum()

	Protected Enum BackboneGroupEnum
		backboneAllTypes = 0
		cosTypes = 1
		deformationTypes = 2
		strengthTypes = 3
	End Enum

End Class
