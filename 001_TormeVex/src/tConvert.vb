' Converts selected drawing entities of one kind into another, replacing each original with a new
' entity or, for blocks, changing them in place. BeginTransaction classifies any preselection. If
' that does not give one source kind, it prompts for the kind, either from a keyword list or by
' picking an entity. The selection is then filtered to that kind and a target is asked for, with a
' second prompt when a block definition is needed. GetConvertedEnts builds the new and old entity
' sets, which ProcessKeyWordResult swaps in the current entity list. The stages share
' convertFromID, mode, hasPostSelected and the one tGetKeyWord prompt. Each prompt suspends the
' command, which resumes in a callback.
Imports MainClassLibrary

Public Class tConvert
	Inherits tTransactor
	Implements ItCommand

	''' <summary>
	''' Tells which stage the next keyword answer belongs to; ProcessKeyWordResult branches on it,
	''' so it must be set before each prompt starts.
	''' </summary>
	Protected Enum ModeEnum As Integer
		ConvertFrom = 0
		ConvertTo = 1
		Finish = 2
	End Enum

	''' <summary>
	''' Source-kind IDs. GetConvertFromKeyWords passes the same numbers (0 to 6) as keyword values,
	''' so the two must stay in step.
	''' </summary>
	Public Const Convert_Block As Integer = 0
	Public Const Convert_Line As Integer = 1
	Public Const Convert_Point As Integer = 2
	Public Const Convert_Polyline As Integer = 3
	Public Const Convert_Shape As Integer = 4
	Public Const Convert_Spline As Integer = 5
	Public Const Convert_SplineShape As Integer = 6
	''' <summary>
	''' -1 means the source kind is not yet known.
	''' </summary>
	Protected convertFromID As Integer
	''' <summary>
	''' Set from the final keyword answer just before GetConvertedEnts; it may be a Type, a
	''' PolylineType value, a BlockDefinition or a picked entity.
	''' </summary>
	Protected convertToKeyWord As Object
	''' <summary>
	''' True when the command chose or cleared the selection itself, so EndTransaction deselects on
	''' exit; False when the user's preselection is used as it stands.
	''' </summary>
	Private hasPostSelected As Boolean
	Protected mode As ModeEnum
	''' <summary>
	''' One prompt transactor is reused for every stage, so its ConsolePrompt, ProcessSelection and
	''' ReturnValue carry over from one stage to the next.
	''' </summary>
	Protected tGetKeyWord As tGetKeyWord
	Public Sub New( _
	ByVal cp As CadPanel)
		MyBase.New(cp, "Convert")
		Me.lStatusMessage = "Convert entity from one type to another: "
		Me.tGetKeyWord = New tGetKeyWord(cp)
	End Sub
	Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
		MyBase.BeginTransaction(e)
		Me.convertFromID = -1
		' The first entity fixes the ID. A later entity of another kind, or any entity with no
		' kind, resets it to -1 and stops. Example: a point then a line gives 2, then 1 ≠ 2, so
		' -1.
		If (MyBase.CadPanel.SelectedEntityCount > 0) Then
			Dim first As Boolean = True
			Dim id As Integer
			For Each lEnt As eEntity In MyBase.CadPanel.SelectedEntities
				If (first) Then
					If (Not Me.GetConvertFromIDFromEntity(lEnt, id)) Then
						Me.convertFromID = -1
						Exit For
					Else
						Me.convertFromID = id
						first = False
					End If
				ElseIf (Not Me.GetConvertFromIDFromEntity(lEnt, id)) Then
					Me.convertFromID = -1
					Exit For
				ElseIf (Not Me.convertFromID = id) Then
					Me.convertFromID = -1
					Exit For
				End If
			Next
			' A mixed or unconvertible preselection is dropped whole rather than trimmed.
			If (Me.convertFromID = -1) Then MyBase.CadPanel.DeselectEntities(False)
		End If
		Me.mode = ModeEnum.ConvertFrom
		' This path is also taken with an empty selection, because convertFromID is still -1.
		If (Me.convertFromID = -1) Then
			Me.hasPostSelected = True
			Me.tGetKeyWord.ConsolePrompt = "Select entity type to convert from: "
			Dim keyWords As New tGetKeyWord.KeyWordCollection
			Me.GetConvertFromKeyWords(keyWords)
			Me.tGetKeyWord.SetKeyWords(keyWords)
			' Allows an entity to be picked as the answer; ProcessKeyWordResult then classifies it
			' through GetConvertFromIDFromEntity.
			Me.tGetKeyWord.ProcessSelection = True
			' Suspended until GetKeyWord_TransactionEnded resumes it.
			Me.Suspend()
			Me.tGetKeyWord.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack( _
			AddressOf Me.GetKeyWord_TransactionEnded), Nothing))
		Else
			Me.hasPostSelected = False
			' Locked entities are dropped first. Selector_TransactionEnded then runs directly with
			' Nothing, so it does not resume a command that was never suspended.
			MyBase.CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf Me.FilterConverToEntities), False)
			Me.Selector_TransactionEnded(Nothing)
		End If
	End Sub
	Protected Overrides Sub EndTransaction( _
	ByVal result As TransactorResultEnum, _
	ByVal returnMessage As String)
		' Clears only a selection this command made, leaving a usable preselection as the user
		' left it.
		If (Me.hasPostSelected) Then MyBase.CadPanel.DeselectEntities(True)
		MyBase.EndTransaction(result, returnMessage)
	End Sub
	''' <summary>
	''' Line and Polyline share one filter that accepts either eLine or IeArcData, so the two can be
	''' mixed. Shape also accepts viewports. An unmatched ID, such as -1, reaches End Function and
	''' yields False.
	''' </summary>
	Protected Overridable Function FilterConverToEntities( _
	ByVal e As eEntity) As Boolean
		If (e.IsLocked) Then Return False
		Select Case Me.convertFromID
			Case Convert_Block : Return GetType(eBlockReference).IsAssignableFrom(e.GetType)
			Case Convert_Point : Return GetType(ePoint).IsAssignableFrom(e.GetType)
			Case Convert_Line, Convert_Polyline
				If Not GetType(IeArcData).IsAssignableFrom(e.GetType) AndAlso _
				Not GetType(eLine).IsAssignableFrom(e.GetType) Then Return False
				Return True
			Case Convert_Shape
				If Not GetType(eShape).IsAssignableFrom(e.GetType) AndAlso _
				Not GetType(eViewport).IsAssignableFrom(e.GetType) Then Return False
				Return True
			Case Convert_Spline : Return GetType(eSpline).IsAssignableFrom(e.GetType)
			Case Convert_SplineShape : Return GetType(eSplineShape).IsAssignableFrom(e.GetType)
		End Select
	End Function
	''' <summary>
	''' Fills addEnts with new entities and delEnts with the originals they replace. An
	''' unconvertible target ends the transaction as Failed and returns False. Block-to-block edits
	''' the references in place and returns empty arrays.
	''' </summary>
	Protected Overridable Function GetConvertedEnts( _
	ByRef addEnts As eEntity(), _
	ByRef delEnts As eEntity()) As Boolean
		Dim la As New List(Of eEntity)(New eEntity() {})
		Dim ld As New List(Of eEntity)(New eEntity() {})
		Dim toType As Type
		' Keyword values are often Type objects, such as GetType(ePoint.cPoint) for "Point";
		' otherwise the answer's own runtime type is used, such as eBlockReference when a block is
		' picked.
		If (GetType(Type).IsAssignableFrom(Me.convertToKeyWord.GetType)) Then
			toType = DirectCast(Me.convertToKeyWord, Type)
		Else
			toType = Me.convertToKeyWord.GetType
		End If
		Select Case Me.convertFromID
			Case Convert_Block
				' The new point takes the block's translation, so it lands on the insertion point;
				' the block itself is deleted.
				If (GetType(ePoint.cPoint).IsAssignableFrom(toType)) Then
					Dim blockInsertPoint As ePoint
					Dim targetEnt As eBlockReference
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						blockInsertPoint = New ePoint(targetEnt.EntityList)
						blockInsertPoint.Open()
						Vector2d.Assign(targetEnt.Transform.TranslationVector, blockInsertPoint.Location)
						blockInsertPoint.Close()
						la.Add(blockInsertPoint, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(BlockDefinition).IsAssignableFrom(toType) OrElse _
				GetType(eBlockReference).IsAssignableFrom(toType)) Then
					' A picked reference supplies its own definition. Otherwise the definition
					' comes from the second prompt's answer.
					Dim blockDef As BlockDefinition
					If (GetType(eBlockReference).IsAssignableFrom(toType)) Then
						blockDef = DirectCast(Me.KeyWordValue, eBlockReference).BlockDefinition
					Else
						blockDef = DirectCast(Me.tGetKeyWord.ReturnValue, BlockDefinition)
					End If
					Dim targetEnt As eBlockReference
					' The list is opened around the in-place edits. la and ld stay empty, so
					' ProcessKeyWordResult adds and removes nothing.
					MyBase.CadPanel.CurrentEntityList.Open()
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						targetEnt.Open()
						targetEnt.BlockDefinition = blockDef
						targetEnt.Close()
					Next
					MyBase.CadPanel.CurrentEntityList.Close()
				End If
			Case Convert_Point
				' A picked block reference is copied in full through its EntityClass, then moved
				' to each point's location.
				If (GetType(eBlockReference).IsAssignableFrom(toType)) Then
					Dim blockRef As eBlockReference = DirectCast(Me.KeyWordValue, eBlockReference)
					Dim convEnt As eBlockReference
					Dim targetEnt As ePoint
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eBlockReference(targetEnt.EntityList)
						convEnt.Open()
						blockRef.EntityClass.Assign(blockRef, convEnt)
						Vector2d.Assign(targetEnt.Location, convEnt.Transform.TranslationVector)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(BlockDefinition).IsAssignableFrom(toType)) Then
					Dim bDef As BlockDefinition = DirectCast(Me.tGetKeyWord.ReturnValue, BlockDefinition)
					Dim convEnt As eBlockReference
					Dim targetEnt As ePoint
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eBlockReference(targetEnt.EntityList)
						convEnt.Open()
						convEnt.BlockDefinition = bDef
						Vector2d.Assign(targetEnt.Location, convEnt.Transform.TranslationVector)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eRebarSect).IsAssignableFrom(toType)) Then
					Dim sRef As eRebarSect = DirectCast(Me.KeyWordValue, eRebarSect)
					Dim sConv As eRebarSect
					Dim targetEnt As ePoint
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						sConv = New eRebarSect(targetEnt.EntityList)
						sConv.Open()
						sRef.EntityClass.Assign(sRef, sConv)
						Vector2d.Assign(targetEnt.Location, sConv.Location)
						sConv.Close()
						la.Add(sConv, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eCrossSection).IsAssignableFrom(toType)) Then
					Dim sRef As eCrossSection = DirectCast(Me.KeyWordValue, eCrossSection)
					Dim sConv As eCrossSection
					Dim targetEnt As ePoint
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						sConv = New eCrossSection(targetEnt.EntityList)
						sConv.Open()
						sRef.EntityClass.Assign(sRef, sConv)
						Vector2d.Assign(targetEnt.Location, sConv.Location)
						sConv.Close()
						la.Add(sConv, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eRebarSect.cRebarSect).IsAssignableFrom(toType)) Then
					Dim targetEnt As ePoint
					Dim convEnt As eRebarSect
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eRebarSect(targetEnt.EntityList)
						convEnt.Open()
						eEntity.AssignPartial(targetEnt, convEnt)
						Vector2d.Assign(targetEnt.Location, convEnt.Location)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eCrossSection.cCrossSection).IsAssignableFrom(toType)) Then
					Dim targetEnt As ePoint
					Dim convEnt As eCrossSection
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eCrossSection(targetEnt.EntityList)
						convEnt.Open()
						convEnt.CrossSectionProviderID = 0
						eEntity.AssignPartial(targetEnt, convEnt)
						Vector2d.Assign(targetEnt.Location, convEnt.Location)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				End If
			Case Convert_Line, Convert_Polyline
				' A polyline's arc-data points become the spline's points; a line contributes its
				' two end points.
				If (GetType(eSpline.cSpline).IsAssignableFrom(toType)) Then
					Dim targetEnt As eEntity
					Dim convEnt As eSpline
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eSpline(targetEnt.EntityList)
						convEnt.Open()
						eEntity.AssignPartial(targetEnt, convEnt)
						If (GetType(IeArcData).IsAssignableFrom(targetEnt.GetType)) Then
							convEnt.AddPointRange(Vector2d.GetClones(DirectCast(targetEnt, IeArcData).Points))
						Else
							convEnt.AddPointRange(New Vector2d() {DirectCast(targetEnt, eLine).Point0, DirectCast(targetEnt, eLine).Point1})
						End If
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eSpline).IsAssignableFrom(toType)) Then
					Dim cRef As eSpline = DirectCast(Me.KeyWordValue, eSpline)
					Dim targetEnt As eEntity
					Dim convEnt As eSpline
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eSpline(targetEnt.EntityList)
						convEnt.Open()
						cRef.EntityClass.Assign(cRef, convEnt)
						' Assign also copies the sample spline's points, so they are cleared
						' before the source geometry is added.
						convEnt.ClearPoints()
						If (GetType(IeArcData).IsAssignableFrom(targetEnt.GetType)) Then
							convEnt.AddPointRange(Vector2d.GetClones(DirectCast(targetEnt, IeArcData).Points))
						Else
							convEnt.AddPointRange(New Vector2d() {DirectCast(targetEnt, eLine).Point0, DirectCast(targetEnt, eLine).Point1})
						End If
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				Else
					' The polyline kind comes either straight from the keyword enum or, for a
					' picked entity, from GetConverToTypeFromEntity.
					Dim polyType As ePolylineSpecial.PolylineType
					If (toType Is GetType(ePolylineSpecial.PolylineType)) Then
						polyType = CType(Me.tGetKeyWord.ReturnValue, ePolylineSpecial.PolylineType)
					ElseIf (GetType(eEntity).IsAssignableFrom(toType)) Then
						If Not ePolylineSpecial.GetConverToTypeFromEntity(DirectCast(Me.KeyWordValue, eEntity), polyType) Then
							Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
							Return False
						End If
					Else
						Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
						Return False
					End If
					Dim target As IeEntity
					' Each source goes through the ePolylineSpecial.Convert overload that matches
					' it: arc data or a plain line.
					For Each target In MyBase.CadPanel.SelectedEntities
						If (GetType(IeArcData).IsAssignableFrom(target.GetType)) Then
							la.Add(ePolylineSpecial.Convert(DirectCast(target, IeArcData), polyType), False)
						Else
							la.Add(ePolylineSpecial.Convert(DirectCast(target, eLine), polyType), False)
						End If
						ld.Add(DirectCast(target, eEntity), False)
					Next
				End If
			Case Convert_Shape
				' The shape's vertices become the spline shape's points, one for one.
				If (GetType(eSplineShape.cSplineShape).IsAssignableFrom(toType)) Then
					Dim targetEnt As eShape
					Dim convEnt As eSplineShape
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eSplineShape(targetEnt.EntityList)
						convEnt.Open()
						eEntity.AssignPartial(targetEnt, convEnt)
						convEnt.AddPointRange(Vector2d.GetClones(targetEnt.Points))
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eSplineShape).IsAssignableFrom(toType)) Then
					Dim cRef As eSplineShape = DirectCast(Me.KeyWordValue, eSplineShape)
					Dim targetEnt As eShape
					Dim convEnt As eSplineShape
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eSplineShape(targetEnt.EntityList)
						convEnt.Open()
						cRef.EntityClass.Assign(cRef, convEnt)
						convEnt.ClearPoints()
						convEnt.AddPointRange(Vector2d.GetClones(targetEnt.Points))
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eViewport.cViewport).IsAssignableFrom(toType)) Then
					Dim targetEnt As eShape
					Dim convEnt As eViewport
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eViewport(targetEnt.EntityList)
						convEnt.Open()
						eEntity.Assign(targetEnt, convEnt)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eViewport).IsAssignableFrom(toType)) Then
					Dim cRef As eViewport = DirectCast(Me.KeyWordValue, eViewport)
					Dim targetEnt As eShape
					Dim convEnt As eViewport
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eViewport(targetEnt.EntityList)
						convEnt.Open()
						' The picked viewport's settings are copied, then the shape part of
						' targetEnt, so each new viewport keeps its shape's outline.
						eEntity.Assign(cRef, convEnt)
						MyBase.CadPanel.GetEntityClass(GetType(eShape)).Assign(targetEnt, convEnt)
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				Else
					Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
					Return False
				End If
			Case Convert_Spline
				Dim polyType As ePolylineSpecial.PolylineType
				' Same polyline-kind lookup as for lines, but a non-entity answer is cast here
				' without a type check.
				If (toType Is GetType(ePolylineSpecial.PolylineType)) Then
					polyType = CType(Me.tGetKeyWord.ReturnValue, ePolylineSpecial.PolylineType)
				ElseIf (Not ePolylineSpecial.GetConverToTypeFromEntity(DirectCast(Me.KeyWordValue, eEntity), polyType)) Then
					Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
					Return False
				End If
				Dim target As eSpline
				For Each target In MyBase.CadPanel.SelectedEntities
					la.Add(eSpline.Convert(target, polyType), False)
					ld.Add(target, False)
				Next
			Case Convert_SplineShape
				' The last point is dropped. Example: a spline shape with 5 points gives a shape
				' with its first 4.
				If (GetType(eShape.cShape).IsAssignableFrom(toType)) Then
					Dim targetEnt As eSplineShape
					Dim convEnt As eShape
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eShape(targetEnt.EntityList)
						convEnt.Open()
						eEntity.AssignPartial(targetEnt, convEnt)
						convEnt.AddPointRange(Vector2d.GetClones(targetEnt.Points.Take(targetEnt.Points.Count - 1)))
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				ElseIf (GetType(eShape).IsAssignableFrom(toType)) Then
					Dim cRef As eShape = DirectCast(Me.KeyWordValue, eShape)
					Dim targetEnt As eSplineShape
					Dim convEnt As eShape
					For Each targetEnt In MyBase.CadPanel.SelectedEntities
						convEnt = New eShape(targetEnt.EntityList)
						convEnt.Open()
						cRef.EntityClass.Assign(cRef, convEnt)
						convEnt.AddPointRange(Vector2d.GetClones(targetEnt.Points))
						convEnt.Close()
						la.Add(convEnt, False)
						ld.Add(targetEnt, False)
					Next
				Else
					Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
					Return False
				End If
			Case Else : Return False
		End Select
		' Both arrays are set only on success; on a False return the caller's variables stay as
		' they were.
		addEnts = la.ToArray
		delEnts = ld.ToArray

		Return True
	End Function
	''' <summary>
	''' Checks run in order and the first match wins. A type that passes two checks gets the earlier
	''' ID. On False, id is left unchanged.
	''' </summary>
	Protected Overridable Function GetConvertFromIDFromEntity( _
	ByVal e As eEntity, _
	ByRef id As Integer) As Boolean

		Dim t As Type = e.GetType
		If (GetType(eBlockReference).IsAssignableFrom(t)) Then
			id = Convert_Block
			Return True
		ElseIf (GetType(eLine).IsAssignableFrom(t)) Then
			id = Convert_Line
			Return True
		ElseIf (GetType(ePoint).IsAssignableFrom(t)) Then
			id = Convert_Point
			Return True
		ElseIf (GetType(ePolyline).IsAssignableFrom(t)) Then
			id = Convert_Polyline
			Return True
		ElseIf (GetType(eShape).IsAssignableFrom(t)) Then
			id = Convert_Shape
			Return True
		ElseIf (GetType(eSpline).IsAssignableFrom(t)) Then
			id = Convert_Spline
			Return True
		ElseIf (GetType(eSplineShape).IsAssignableFrom(t)) Then
			id = Convert_SplineShape
			Return True
		Else : Return False
		End If

	End Function
	''' <summary>
	''' Values are the integer Convert_ IDs, which ProcessKeyWordResult detects by type. List order
	''' differs from ID order: Point (2) is listed before Line (1).
	''' </summary>
	Protected Overridable Sub GetConvertFromKeyWords( _
	ByRef lst As tGetKeyWord.KeyWordCollection)
		lst.ImageSize = New Size(16, 16)
		lst.Add(New tGetKeyWord.KeyWordArgs("Block", 0, My.Resources.Icon_DefBlock))
		lst.Add(New tGetKeyWord.KeyWordArgs("Point", 2, My.Resources.Icon_Point))
		lst.Add(New tGetKeyWord.KeyWordArgs("Line", 1, My.Resources.Icon_Line))
		lst.Add(New tGetKeyWord.KeyWordArgs("Polyline", 3, My.Resources.Icon_Polyline))
		lst.Add(New tGetKeyWord.KeyWordArgs("Shape", 4, My.Resources.Icon_Shape))
		lst.Add(New tGetKeyWord.KeyWordArgs("Spline", 5, My.Resources.Icon_Spline))
		lst.Add(New tGetKeyWord.KeyWordArgs("SplineShape", 6, My.Resources.Icon_SplineShape))
	End Sub
	''' <summary>
	''' Values are either marker Types, such as cPoint, or PolylineType values; GetConvertedEnts
	''' tells them apart through toType. Every case enables picking, so a sample entity can stand in
	''' for a target type.
	''' </summary>
	Protected Overridable Sub GetConvertToKeyWords( _
	ByRef consolePrompt As String, _
	ByRef processSelection As Boolean, _
	ByRef lst As tGetKeyWord.KeyWordCollection)
		consolePrompt = "Select entity type to convert to: "
		Select Case Me.convertFromID
			Case Convert_Block
				processSelection = True
				lst.Add(New tGetKeyWord.KeyWordArgs("Other block", GetType(BlockDefinition), My.Resources.Icon_DefBlock))
				lst.Add(New tGetKeyWord.KeyWordArgs("Point", GetType(ePoint.cPoint), My.Resources.Icon_Point))
			Case Convert_Point
				processSelection = True
				lst.Add(New tGetKeyWord.KeyWordArgs("Rebar", GetType(eRebarSect.cRebarSect), My.Resources.Icon_RebarSect))
				lst.Add(New tGetKeyWord.KeyWordArgs("Cross-section", GetType(eCrossSection.cCrossSection), My.Resources.Icon_CrossSectionAISC))
				lst.Add(New tGetKeyWord.KeyWordArgs("Block", GetType(BlockDefinition), My.Resources.Icon_DefBlock))
			Case Convert_Line, Convert_Polyline
				processSelection = True
				lst.ImageSize = New Size(16, 16)
				lst.Add(New tGetKeyWord.KeyWordArgs("Polyline", ePolylineSpecial.PolylineType.Polyline, My.Resources.Icon_Polyline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Breakline", ePolylineSpecial.PolylineType.Breakline, My.Resources.Icon_Breakline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Roughline", ePolylineSpecial.PolylineType.Roughline, My.Resources.Icon_Roughline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Cloud", ePolylineSpecial.PolylineType.Cloud, My.Resources.Icon_Cloud))
				lst.Add(New tGetKeyWord.KeyWordArgs("Rebar", ePolylineSpecial.PolylineType.Rebar, My.Resources.Icon_Rebar))
				lst.Add(New tGetKeyWord.KeyWordArgs("Pipe", ePolylineSpecial.PolylineType.Pipe, My.Resources.Icon_Pipe))
				lst.Add(New tGetKeyWord.KeyWordArgs("Spline", GetType(eSpline.cSpline), My.Resources.Icon_SplineShape))
			Case Convert_Shape
				processSelection = True
				lst.ImageSize = New Size(16, 16)
				lst.Add(New tGetKeyWord.KeyWordArgs("Spline shape", GetType(eSplineShape.cSplineShape), My.Resources.Icon_SplineShape))
				lst.Add(New tGetKeyWord.KeyWordArgs("Viewport", GetType(eViewport.cViewport), My.Resources.Icon_Viewport))
			Case Convert_Spline
				processSelection = True
				lst.ImageSize = New Size(16, 16)
				lst.Add(New tGetKeyWord.KeyWordArgs("Polyline", ePolylineSpecial.PolylineType.Polyline, My.Resources.Icon_Polyline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Breakline", ePolylineSpecial.PolylineType.Breakline, My.Resources.Icon_Breakline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Roughline", ePolylineSpecial.PolylineType.Roughline, My.Resources.Icon_Roughline))
				lst.Add(New tGetKeyWord.KeyWordArgs("Cloud", ePolylineSpecial.PolylineType.Cloud, My.Resources.Icon_Cloud))
				lst.Add(New tGetKeyWord.KeyWordArgs("Rebar", ePolylineSpecial.PolylineType.Rebar, My.Resources.Icon_Rebar))
				lst.Add(New tGetKeyWord.KeyWordArgs("Pipe", ePolylineSpecial.PolylineType.Pipe, My.Resources.Icon_Pipe))
			Case Convert_SplineShape
				processSelection = True
				lst.ImageSize = New Size(16, 16)
				lst.Add(New tGetKeyWord.KeyWordArgs("Shape", GetType(eShape.cShape), My.Resources.Icon_Shape))
		End Select
	End Sub
	''' <summary>
	''' Returns True only when the target needs a block definition, filling lst with the panel's
	''' block definitions. With False, the first answer goes straight to conversion. In the Block
	''' case, a type matching neither test leaves the Select and yields False.
	''' </summary>
	Protected Overridable Function GetExtendedConvertToData( _
	ByRef consolePrompt As String, _
	ByRef processSelection As Boolean, _
	ByRef lst As tGetKeyWord.KeyWordCollection) As Boolean
		Select Case Me.convertFromID
			Case Convert_Block
				' KeyWordValue still holds the convert-to answer here, because no new prompt has
				' run since.
				Dim toType As Type = If(TypeOf Me.KeyWordValue Is Type, DirectCast(Me.KeyWordValue, Type), Me.KeyWordValue.GetType)
				If (GetType(BlockDefinition).IsAssignableFrom(toType)) Then
					Call TormeVex.tGetKeyWord.GetBlockDefKeyWordArgs(MyBase.CadPanel, lst)
					Return True
				ElseIf (toType Is GetType(ePoint.cPoint)) Then
					Return False
				End If
			Case Convert_Point
				Dim toType As Type = If(TypeOf Me.KeyWordValue Is Type, DirectCast(Me.KeyWordValue, Type), Me.KeyWordValue.GetType)
				If (GetType(BlockDefinition).IsAssignableFrom(toType)) Then
					Call TormeVex.tGetKeyWord.GetBlockDefKeyWordArgs(MyBase.CadPanel, lst)
					Return True
				Else : Return False
				End If
			Case Else : Return False
		End Select
	End Function
	''' <summary>
	''' mode is set to Finish first, so both the second prompt's answer and the direct
	''' ProcessKeyWordResult call reach the conversion branch.
	''' </summary>
	Private Sub GetExtendedConvertToData()
		Me.mode = ModeEnum.Finish
		Dim keyWords As New tGetKeyWord.KeyWordCollection
		If (Me.GetExtendedConvertToData(Me.tGetKeyWord.ConsolePrompt, Me.tGetKeyWord.ProcessSelection, keyWords)) Then
			Me.tGetKeyWord.SetKeyWords(keyWords)
			Me.Suspend()
			Me.tGetKeyWord.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack( _
			AddressOf Me.GetKeyWord_TransactionEnded), Nothing, False, False))
		Else
			Me.ProcessKeyWordResult()
		End If
	End Sub
	''' <summary>
	''' Shared callback for every keyword prompt. It resumes first, so EndTransaction and the next
	''' prompt run on an active command.
	''' </summary>
	Private Sub GetKeyWord_TransactionEnded(ByVal e As TransactionArgs)
		Me.Resume(False, False)
		Select Case e.Result
			Case TransactorResultEnum.Canceled
				Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
			Case TransactorResultEnum.Failed
				Me.EndTransaction(TransactorResultEnum.Failed, "failed: " & e.ReturnMessage)
			Case TransactorResultEnum.Successful
				Me.ProcessKeyWordResult()
		End Select
	End Sub
	''' <summary>
	''' The keyword answer. An entity picked at the prompt comes back as the list of entities under
	''' the cursor, and the first of them is the answer.
	''' </summary>
	Private Function KeyWordValue() As Object
		If (TypeOf Me.tGetKeyWord.ReturnValue Is List(Of eEntity)) Then Return DirectCast(Me.tGetKeyWord.ReturnValue, List(Of eEntity))(0)
		Return Me.tGetKeyWord.ReturnValue
	End Function
	''' <summary>
	''' Moves one stage on each call: ConvertFrom, then ConvertTo, then Finish.
	''' </summary>
	Private Sub ProcessKeyWordResult()
		Select Case Me.mode
			Case ModeEnum.ConvertFrom
				' An Integer means a keyword was chosen; anything else is a picked entity,
				' classified by its type.
				If (Me.tGetKeyWord.ReturnValue.GetType Is GetType(Integer)) Then
					Me.convertFromID = CInt(Me.tGetKeyWord.ReturnValue)
				ElseIf Not Me.GetConvertFromIDFromEntity(DirectCast(Me.KeyWordValue, eEntity), Me.convertFromID) Then
					Me.EndTransaction(TransactorResultEnum.Failed, "selected entity not convertible.")
					Exit Sub
				End If
				' The preselection is trimmed to the chosen kind. If nothing remains, the selector
				' runs with the same filter, so only convertible, unlocked entities can be picked.
				MyBase.CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf Me.FilterConverToEntities), False)
				If (MyBase.CadPanel.SelectedEntityCount = 0) Then
					Me.Suspend()
					With MyBase.CadPanel.Selector
						.EntityFilter = New EntityFilter(AddressOf Me.FilterConverToEntities)
						' The selector's selection belongs to this command, so it is cleared when
						' the command ends.
						Me.hasPostSelected = True
						.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack( _
						AddressOf Me.Selector_TransactionEnded), Nothing))
					End With
				Else
					Me.hasPostSelected = False
					Me.Selector_TransactionEnded(Nothing)
				End If
			Case ModeEnum.ConvertTo
				Me.GetExtendedConvertToData()
			Case ModeEnum.Finish
				Dim addEnts() As eEntity = Nothing
				Dim delEnts() As eEntity = Nothing
				' Captured from whichever prompt answered last: the convert-to prompt, or the
				' block-definition prompt if one ran.
				Me.convertToKeyWord = Me.KeyWordValue
				If (Not Me.GetConvertedEnts( _
				addEnts, _
				delEnts)) Then
					' GetConvertedEnts has already ended the transaction when it fails for an
					' unconvertible target.
					Exit Sub
				ElseIf (addEnts.Length > 0 OrElse delEnts.Length > 0) Then
					' New entities are added and old ones removed within one open/close of the
					' list.
					MyBase.CadPanel.CurrentEntityList.Open()
					MyBase.CadPanel.CurrentEntityList.AddRange(addEnts)
					MyBase.CadPanel.CurrentEntityList.RemoveRange(delEnts)
					MyBase.CadPanel.CurrentEntityList.Close()
				End If
				Me.EndTransaction(TransactorResultEnum.Successful, "")
		End Select
	End Sub
	''' <summary>
	''' e is Nothing when called directly without a suspended sub-transaction, so Resume runs only
	''' after a real selector run.
	''' </summary>
	Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
		If (e IsNot Nothing) Then Me.Resume(False, False)
		If MyBase.CadPanel.SelectedEntityCount = 0 Then
			Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
		Else
			Me.mode = ModeEnum.ConvertTo
			Dim keyWords As New tGetKeyWord.KeyWordCollection
			Me.GetConvertToKeyWords( _
			Me.tGetKeyWord.ConsolePrompt, _
			Me.tGetKeyWord.ProcessSelection, _
			keyWords)
			Me.tGetKeyWord.SetKeyWords(keyWords)
			Me.Suspend()
			Me.tGetKeyWord.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack( _
			AddressOf Me.GetKeyWord_TransactionEnded), Nothing, False, False))
		End If
	End Sub

	Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
	''' <summary>
	''' Files the command under the panel's Edit category.
	''' </summary>
	Public ReadOnly Property Category As Integer Implements ItCommand.Category
		Get
			Return CadPanel.CommandCategoryEnum.Edit
		End Get
	End Property
	Public ReadOnly Property Commands As String() Implements ItCommand.Commands
		Get
			Return Me.lCommands
		End Get
	End Property
	''' <summary>
	''' The setter raises EnabledChanged on every assignment, even when the value is unchanged.
	''' </summary>
	Public Property Enabled As Boolean Implements ItCommand.Enabled
		Get
			Return Me.lEnabled
		End Get
		Set(ByVal value As Boolean)
			Me.lEnabled = value
			RaiseEvent EnabledChanged(Me, New EventArgs)
		End Set
	End Property
	''' <summary>
	''' Names the user can type to start this command.
	''' </summary>
	Private lCommands() As String = New String() {"Convert", "conv"}
	Private lEnabled As Boolean = True
	Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_ConvertPolyline
		End Get
	End Property
	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Convert entity from one type to another."
		End Get
	End Property

End Class
