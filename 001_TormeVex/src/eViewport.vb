' Keeps a viewport shape that shows another layout's entities inside its own outline, mapping them
' through a TransformProvider. The eViewport instance holds the state: the viewed layout, a
' transform, the layer overrides and a cached list of entities in view. The nested cViewport class
' does the drawing, selection, snapping, file IO and geometry edits by reading that state. The
' cache is rebuilt lazily by EntsInView and is marked stale whenever the outline, the transform,
' the viewed layout or its entity list changes. Event handlers are attached when the entity gets a
' nonzero Handle and detached when it returns to zero, and most setters demand that the entity be
' open.
Imports MainClassLibrary
Imports System.Drawing.Drawing2D

''' <summary>
''' A shape whose content is a transformed view of another Layout; it serves both as a block
''' reference (through Transform) and as a layer override source for the entities it draws.
''' </summary>
Public Class eViewport
	Inherits eShape
	Implements IeBlockReference, IeLayerOverride
	Public Shadows ReadOnly Property EntityClass As cViewport
		Get
			Return DirectCast(MyBase.EntityClass, cViewport)
		End Get
	End Property
#Region "Private Variables"
	Private lDrawOutline As Boolean = True
	''' <summary>
	''' Cached result of EntsInView; it is only valid while entsInViewUpdated is True.
	''' </summary>
	Private lEntsInView As New List(Of eEntity)
	''' <summary>
	''' Cleared by every change that can alter which entities fall inside the view, and set again
	''' only by the EntsInView getter after it rebuilds the list.
	''' </summary>
	Private entsInViewUpdated As Boolean
	Private lHideContent As Boolean
	Private lIsEditing As Boolean
	Private lLayerOverrides As LayerOverrideList
	Private lLayoutViewed As Layout
	''' <summary>
	''' Shared, so a single MoveView setting governs Translate for every viewport at once.
	''' </summary>
	Private Shared lMoveView As Boolean
	Private lOverrideChildLayers As Boolean
	''' <summary>
	''' Maps the viewed layout's coordinates to this viewport's coordinates; ToLocal goes the other
	''' way, from viewport space into the viewed layout.
	''' </summary>
	Private lTransform As New TransformProvider
#End Region 'Private Variables
#Region "Public Properties"
	Public Property DrawOutline As Boolean
		Get
			Return lDrawOutline
		End Get
		Set	(value As Boolean)
			If Not IsOpen Then Throw New System.Exception("Not open for editing.")
			lDrawOutline = value
		End Set
	End Property
	''' <summary>
	''' The list is rebuilt on every read while the viewport is open, because the outline may be
	''' changing during the edit. When closed, it is rebuilt only after something has cleared
	''' entsInViewUpdated.
	''' </summary>
	Public ReadOnly Property EntsInView As ReadOnlyList(Of eEntity)
		Get
			If Me.IsOpen OrElse Not entsInViewUpdated Then
				' While the entity is open, the bounding box may lag behind the edited points, so
				' it is recalculated before it is mapped into the viewed layout.
				If IsOpen Then Me.EntityClass.CalculateBoundingBox(Me)
				' Maps the viewport's bounding box into the viewed layout. The result may be
				' rotated, so an axis-aligned box around its corners is also built for the
				' per-entity Indexes test.
				Dim l As BoxRotated = TransformProvider.ToLocal(lTransform, lBoundingBox)
				Dim b As New BoundingBox(l.GetPoints(False))
				' FilterNotCircular drops every nested viewport from the query, so a view can
				' never recurse into another viewport's content.
				Dim nearbyEnts As ReadOnlyList(Of eEntity) = lLayoutViewed.EntityList.GetNearbyEntities(l, Me.CadPanel.RegenMonitor, True, AddressOf FilterNotCircular)
				lEntsInView.Clear()
				For Each en As eEntity In nearbyEnts
					If en.EntityClass.Indexes(en, b) Then lEntsInView.Add(en, False)
				Next en
				entsInViewUpdated = True
			End If
			Return lEntsInView.ReadOnlyList
		End Get
	End Property
	''' <summary>
	''' Returns the cached count without refreshing. It reads zero before the first EntsInView call
	''' and can lag behind after an invalidation.
	''' </summary>
	Public ReadOnly Property EntsInViewCount As Integer
		Get
			Return lEntsInView.Count
		End Get
	End Property
	Public Property [HideContent] As Boolean
		Get
			Return lHideContent
		End Get
		Set	(value As Boolean)
			If Not IsOpen Then Throw New System.Exception("Not open for editing.")
			lHideContent = value
		End Set
	End Property
	''' <summary>
	''' The range 1 to 10000 applies to the inverse. It therefore keeps Transform.Scale between
	''' 0.0001 and 1; for example, an InverseScale of 50 stores a Scale of 0.02.
	''' </summary>
	<NumericValidationAttributes(UseRangeEnum.Both, 1, 10000, False, False, False)> _
	Public Property InverseScale As Double 'the scale from the pageBase cs to the world cs
		Get
			Return 1 / lTransform.Scale
		End Get
		Set	(value As Double)
			lTransform.Scale = 1 / value
		End Set
	End Property
	Friend Property IsEditing As Boolean
		Get
			Return lIsEditing
		End Get
		Set	(value As Boolean)
			lIsEditing = value
		End Set
	End Property
	Public ReadOnly Property LayerOverrides As LayerOverrideList Implements IeLayerOverride.LayerOverrides
		Get
			Return lLayerOverrides
		End Get
	End Property
	''' <summary>
	''' Moves the Closed subscription from the old layout's entity list to the new one, and only
	''' while the entity has a Handle, which matches what OnHandleChanged attaches. Setting the same
	''' layout again returns early and leaves the cache untouched.
	''' </summary>
	Public Overridable Property LayoutViewed As Layout
		Get
			Return lLayoutViewed
		End Get
		Set	(value As Layout)
			If Not IsOpen Then Throw New System.Exception("Not open for editing.")
			If value Is lLayoutViewed Then Exit Property
			If lLayoutViewed IsNot Nothing AndAlso Handle <> 0 Then RemoveHandler lLayoutViewed.EntityList.Closed, AddressOf LayoutViewed_EntityListClosed
			lLayoutViewed = value
			If lLayoutViewed IsNot Nothing Then
				entsInViewUpdated = False
				If Handle <> 0 Then AddHandler lLayoutViewed.EntityList.Closed, AddressOf LayoutViewed_EntityListClosed
			End If
		End Set
	End Property
	''' <summary>
	''' Unlike the other flag setters, this one needs no open state, because the value is Shared and
	''' not part of any single entity.
	''' </summary>
	Public Property MoveView As Boolean
		Get
			Return lMoveView
		End Get
		Set	(value As Boolean)
			lMoveView = value
		End Set
	End Property
	Public Property OverrideChildLayers As Boolean
		Get
			Return lOverrideChildLayers
		End Get
		Set	(value As Boolean)
			If Not IsOpen Then Throw New System.Exception("Not open for editing.")
			lOverrideChildLayers = value
		End Set
	End Property
	Public ReadOnly Property Transform As TransformProvider Implements IeBlockReference.Transform
		Get
			Return lTransform
		End Get
	End Property
#End Region 'Public Properties
#Region "Methods"
#Region "Private Methods"
	''' <summary>
	''' Deleting a layer must also drop its entry from the override list. The override list only
	''' accepts changes while this entity is open, so the entity list and then the entity are opened
	''' on demand. Afterward, only what this handler opened is closed, in reverse order.
	''' </summary>
	Private Sub CadPanelLayers_ListChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
		'if a layer is deleted then override and remove its layer overrides
		If e.ListChangedType = ListChangedType.RemoveItems Then
			Dim openedAlready As Boolean = IsOpen
			Dim openedEL As Boolean = Me.EntityList.IsOpen
			For Each ly As Layer In e.ItemsAddedOrRemoved
				If lLayerOverrides.ContainsKey(ly) Then
					If Not (Me.EntityList.IsOpen) Then Me.EntityList.Open()
					If Not IsOpen Then Open()
					lLayerOverrides.Remove(ly)
				End If
			Next ly
			If IsOpen AndAlso Not openedAlready Then Close()
			If (Me.EntityList.IsOpen) AndAlso Not openedEL Then Me.EntityList.Close()
		End If
	End Sub
	''' <summary>
	''' Called for each sub-entity drawn through this viewport (DrawClassSpecific sets
	''' args.LayerOverride). A suppression from the override list always wins. Otherwise, with
	''' OverrideChildLayers on, pens and colors come from the viewport's own layer and the result is
	''' Overridden; with it off, the list's own result is passed through.
	''' </summary>
	Public Function ApplyLayerOverride(ByVal subEnt As eEntity, ByVal args As DrawArgs) As LayerOverrideResultEnum _
		Implements IeLayerOverride.ApplyLayerOverride
		Dim lterm As LayerOverrideResultEnum = lLayerOverrides.ApplyLayerOverride(subEnt, args)
		If lterm = LayerOverrideResultEnum.SuppressDraw Then Return lterm
		If lOverrideChildLayers Then
			SetPens(Layer, args)
			If args.UseAlternateColors Then
				args.LinePen.Color = lLayer.ColorAlternate
				args.FillBrush.Color = lLayer.BackColorAlternate
			Else
				args.LinePen.Color = lLayer.Color
				args.FillBrush.Color = lLayer.BackColor
			End If
			' Runs after the layer colors are written, so selection or hover states can still
			' alter the colors that were just set.
			EntityUIState.AdjustColors(DirectCast(EntityUIState, EntityUIState), args)
			Return LayerOverrideResultEnum.Overridden
		Else
			Return lterm
		End If
	End Function
	''' <summary>
	''' Handles a deleted layout, or a reset of the whole dictionary. If the viewed layout is no
	''' longer in the dictionary, LayoutViewed is cleared, using the same open-then-restore pattern
	''' as the layer handler because the setter throws unless the entity is open.
	''' </summary>
	Private Sub CadPanelLayouts_ListChanged(ByVal sendeer As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
		Select Case e.ListChangedType
			Case ListChangedType.RemoveItems, ListChangedType.Reset
				If lLayoutViewed IsNot Nothing AndAlso Not CadPanel.LayoutDictionary.Contains(lLayoutViewed) Then
					Dim openedEL As Boolean = EntityList.IsOpen
					Dim openedAlready As Boolean = IsOpen
					If Not (openedEL) Then EntityList.Open()
					If Not (openedAlready) Then Open()
					LayoutViewed = Nothing
					If Not (openedAlready) Then Close()
					If Not (openedEL) Then EntityList.Close()
				End If
		End Select
	End Sub
	''' <summary>
	''' Returns True when the viewport already sits on targetSpace, or when any viewport on
	''' targetSpace views a layout that leads back to it. For example, viewport V on layout A
	''' targeting B returns True if B holds a viewport that views A.
	''' </summary>
	Public Shared Function CheckForCircularity(ByVal viewingViewport As eViewport, ByVal targetSpace As Layout) As Boolean
		If viewingViewport.Layout Is targetSpace Then Return True
		For Each en As eEntity In targetSpace.EntityList
			If GetType(eViewport).IsAssignableFrom(en.GetType) Then
				With DirectCast(en, eViewport)
					If Not .LayoutViewed Is Nothing Then
						If CheckForCircularity(viewingViewport, .LayoutViewed) Then Return True
					End If
				End With
			End If
		Next en
		Return False
	End Function
	Public Function FilterNotCircular(ByVal e As eEntity) As Boolean 'used for queries like nearby entities - I want only entities that cannot lead back to a circular viewport reference
		Return Not (GetType(eViewport).IsAssignableFrom(e.GetType))
	End Function
	''' <summary>
	''' With a single layout there is nothing else to view, so the result is Nothing. Otherwise
	''' layouts are scanned in dictionary order and the first non-circular one is returned; if every
	''' layout is circular, the result is Nothing.
	''' </summary>
	Public Shared Function GetFirstViewableLayout(ByVal vp As eViewport) As Layout
		Dim layds As LayoutDictionary = vp.CadPanel.LayoutDictionary
		If layds.Count = 1 Then Return Nothing 'there is only one layout
		Dim layt As Layout = Nothing
		Dim found As Boolean
		Dim i As Integer
		While i < layds.Count
			layt = layds.Item(i)
			If Not (CheckForCircularity(vp, layt)) Then
				found = True
				Exit While
			End If
			i += 1
		End While
		If found Then Return layt Else Return Nothing
	End Function
	''' <summary>
	''' All three SelectsEnt overloads first ask the override list whether the entity's drawing is
	''' suppressed. A hidden sub-entity can therefore never be picked through the viewport. The
	''' points arrive already mapped into the viewed layout.
	''' </summary>
	Protected Overridable Function SelectsEnt(ByVal en As IeEntity, ByVal point0BCS As Vector2d, ByVal point1BCS As Vector2d) As Boolean
		'check for a layer override - supress draw could be set
		If lLayerOverrides.IsDrawSupressed(en) Then Return False
		Return en.EntityClass.Selects(en, point0BCS, point1BCS)
	End Function
	Protected Overridable Function SelectsEnt(ByVal en As IeEntity, ByVal p As Vector2d, ByVal r As Double) As Boolean
		If lLayerOverrides.IsDrawSupressed(en) Then Return False
		Return en.EntityClass.Selects(en, p, r)
	End Function
	Protected Overridable Function SelectsEnt(ByVal en As IeEntity, ByVal bBCS As BoxRotated, ByVal crossing As Boolean) As Boolean
		If lLayerOverrides.IsDrawSupressed(en) Then Return False
		Return en.EntityClass.Selects(en, bBCS, crossing)
	End Function
	''' <summary>
	''' Any edit to the override list while the viewport is closed raises an exception, so callers
	''' must open the entity before touching LayerOverrides.
	''' </summary>
	Private Sub LayerOverrides_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
		If Not IsOpen Then Throw New System.Exception("Not open for editing.")
	End Sub
	''' <summary>
	''' Fires when the viewed layout finishes an edit; its entities may have moved, so the cache is
	''' marked stale.
	''' </summary>
	Private Sub LayoutViewed_EntityListClosed(ByVal sender As Object, ByVal e As EventArgs)
		entsInViewUpdated = False
	End Sub
	''' <summary>
	''' Both constructors do the same wiring. The override list and the transform are watched from
	''' the start, while the dictionary and layout events wait for a Handle in OnHandleChanged.
	''' </summary>
	Public Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
		MyBase.New(eLst, ci)
		lLayerOverrides = New LayerOverrideList(CadPanel)
		lHatchPattern = HatchPatternEnum.None
		AddHandler lLayerOverrides.ListChanged1, AddressOf LayerOverrides_ListChanged
		AddHandler lTransform.Validated, AddressOf Transform_Validated
	End Sub
#End Region 'Private Methods
#Region "Friend Methods"
	''' <summary>
	''' Resolves the cViewport class from the panel, so a caller only needs the target entity list.
	''' </summary>
	Public Sub New(ByVal eLst As EntityList)
		MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cViewport)))
		lLayerOverrides = New LayerOverrideList(CadPanel)
		lHatchPattern = HatchPatternEnum.None
		AddHandler lLayerOverrides.ListChanged1, AddressOf LayerOverrides_ListChanged
		AddHandler lTransform.Validated, AddressOf Transform_Validated
	End Sub
	''' <summary>
	''' A zero Handle marks an unregistered entity. Handlers are attached on the move from zero to
	''' nonzero and detached on the move back, so an unregistered viewport never reacts to layer,
	''' layout or entity list events.
	''' </summary>
	Protected Overrides Sub OnHandleChanged(ByVal e As eEntity.HandleChangedEventArgs)
		If Handle = 0 Then
			If e.OldHandle <> 0 Then 'went from open to not open
				RemoveHandler CadPanel.LayerDictionary.ListChanged1, AddressOf CadPanelLayers_ListChanged
				RemoveHandler CadPanel.LayoutDictionary.ListChanged1, AddressOf CadPanelLayouts_ListChanged
				If lLayoutViewed IsNot Nothing Then
					RemoveHandler lLayoutViewed.EntityList.Closed, AddressOf LayoutViewed_EntityListClosed
				End If
			End If
		ElseIf e.OldHandle = 0 Then 'went from not open to open
			AddHandler CadPanel.LayerDictionary.ListChanged1, AddressOf CadPanelLayers_ListChanged
			AddHandler CadPanel.LayoutDictionary.ListChanged1, AddressOf CadPanelLayouts_ListChanged
			If lLayoutViewed IsNot Nothing Then
				AddHandler lLayoutViewed.EntityList.Closed, AddressOf LayoutViewed_EntityListClosed
			End If
		End If
		MyBase.OnHandleChanged(e)
	End Sub
	''' <summary>
	''' Moving the outline changes which area of the viewed layout is visible, so the cache must be
	''' rebuilt.
	''' </summary>
	Protected Overrides Sub OnPointListChanged()
		entsInViewUpdated = False
		MyBase.OnPointListChanged()
	End Sub
	''' <summary>
	''' Fits box bCP, given in viewed-layout units, into the viewport. For example, with a 200x100
	''' viewport centered at (100,50) and a 400x100 box centered at (200,50), the scale is min(0.5,
	''' 1) = 0.5. The translation is then (100,50) minus (200,50)*0.5, which gives (0,25).
	''' </summary>
	Public Shared Sub SetViewLimit(ByVal vp As eViewport, ByVal bCP As BoundingBox, ByVal Optional postScaleFactor As Double = 1)
		'Scales the layout to view bCP at specified scale and then translates it to be on the center of the viewport
		Dim bVP As BoundingBox = vp.lBoundingBox
		' The scale is clamped by the limits of the layout that holds the viewport, not the viewed
		' one. If bCP has zero width or height, the division yields infinity, and then the clamp
		' decides the value.
		Dim scale2set As Double = Math.Min(bVP.Width / bCP.Width, bVP.Height / bCP.Height) * postScaleFactor
		'set the tranlate and scale properties
		If scale2set > vp.Layout.MaxViewScale Then scale2set = vp.Layout.MaxViewScale _
		Else If scale2set < vp.Layout.MinViewScale Then scale2set = vp.Layout.MinViewScale
		' Validation is switched off only around the scale assignment; the translation is then
		' written in place through Vector2d.Assign.
		vp.lTransform.CausesValidation = False
		vp.lTransform.Scale = scale2set
		vp.lTransform.CausesValidation = True
		Vector2d.Assign(bVP.GetCenter - bCP.GetCenter * scale2set, vp.lTransform.TranslationVector)
	End Sub
	Protected Overridable Function SnapEnt(ByVal en As eEntity, ByVal sc As SnapConstraint) As Boolean
		Return en.EntityClass.Snap(en, sc)
	End Function
	Private Shared Sub SyncViewedLayoutWithBoundingBox(ByVal vp As eViewport)
		' A zero diagonal in the extents means the viewed layout has nothing to fit, so the
		' transform is left as it is.
		If vp.lLayoutViewed.EntityList.Extents.Diagonal = 0 Then Exit Sub 'exit if no entities in LayoutViewed
		SetViewLimit(vp, vp.lLayoutViewed.EntityList.Extents)
	End Sub
	''' <summary>
	''' Changing the transform through its validated path requires the entity to be open, and it
	''' always invalidates the cached view.
	''' </summary>
	Private Sub Transform_Validated(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
		If Not IsOpen Then Throw New System.Exception("Not open for editing.")
		entsInViewUpdated = False
	End Sub
#End Region 'Friend Methods
#End Region 'Methods
#Region "Nested Types"
	''' <summary>
	''' Class-level behavior shared by every eViewport: IO, drawing, selection through the viewport
	''' window, snapping and the geometry edits that must keep Transform in step with the outline.
	''' </summary>
	Public Class cViewport
		Inherits eShape.cShape
		Implements IcNestedLayer
#Region "Constructors"
		Public Sub New(cp As CadPanel)
			MyBase.New(cp, "Viewport")
			' Appends the viewport's own names after the base names. With 5 base names, the array
			' holds 12 entries: indices 0 to 4 from the base and 5 to 11 from
			' additionalIOPropertyNames. VB runs field initializers after MyBase.New, so the extra
			' list is already set at this point.
			Dim baseCount As Integer = MyBase.IOPropertyNames.Length
			Dim allNames(baseCount + additionalIOPropertyNames.Length - 1) As String
			For i As Integer = 0 To baseCount - 1
				allNames(i) = MyBase.IOPropertyNames(i)
			Next i
			For i As Integer = baseCount To allNames.Length - 1
				allNames(i) = additionalIOPropertyNames(i - baseCount)
			Next i
			lIOPropertyNames = allNames
		End Sub
#End Region 'Constructors
		''' <summary>
		''' These names are read and written through reflection, which is how the transform and
		''' flags are stored, while WriteClassSpecificData only writes the layout name and the
		''' overrides.
		''' </summary>
		Private additionalIOPropertyNames As String() = {"DrawOutline", "Transform.TranslationVector", _
																				"Transform.Angle", "Transform.Scale", "Transform.IsMirrored", "OverrideChildLayers", "HideContent"}
		Public Overrides ReadOnly Property AllowCustomProperties As Boolean
			Get
				Return False
			End Get
		End Property
		Public Overrides ReadOnly Property AllowAddToBlock As Boolean
			Get
				Return False
			End Get
		End Property
		Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
			Get
				' Fetched once from the panel's command transactors and then reused for every
				' later double click.
				If lDoubleClickTransactor Is Nothing Then
					lDoubleClickTransactor = CType(CadPanel.GetCommandTransactor("ViewportEdit"), ItEditorByDoubleClick)
				End If
				Return lDoubleClickTransactor
			End Get
		End Property
		Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
			Get
				Return DrawOrderPriorityEnum.Viewport
			End Get
		End Property
		Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
			Get
				Return New EntityEditorViewport(CadPanel)
			End Get
		End Property
		Public Overrides ReadOnly Property eType As System.Type
			Get
				Return GetType(eViewport)
			End Get
		End Property
		Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
			'called by eEntity.Assign which checks for matching type
			'source and dest are guaranteed by calling method to be same subType as me
			MyBase.Assign(source, dest)
			Dim s As eViewport = DirectCast(source, eViewport)
			Dim d As eViewport = DirectCast(dest, eViewport)
			'copy the properties
			d.LayoutViewed = s.lLayoutViewed
			d.lTransform.CausesValidation = False
			' The transform is copied with validation off, so the copy does not run
			' Transform_Validated on dest; the cache is cleared explicitly at the end instead.
			TransformProvider.Assign(s.lTransform, d.lTransform)
			d.lTransform.CausesValidation = True
			d.lDrawOutline = s.lDrawOutline
			d.lOverrideChildLayers = s.lOverrideChildLayers
			d.lHideContent = s.lHideContent
			LayerOverrideList.Match(s.lLayerOverrides, d.lLayerOverrides)
			d.entsInViewUpdated = False
		End Sub
		Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
			MyBase.CalculateBoundingBox(e)
			With DirectCast(e, eViewport)
			End With
		End Sub
		''' <summary>
		''' Builds a viewport in the same list as the shape, copies the shape's data, and points it
		''' at the first layout it can view without circularity. If there is none, LayoutViewed
		''' stays Nothing and the viewport draws its warning icon.
		''' </summary>
		Public Shared Function ConvertFrom(ByVal sh As eShape) As eViewport
			Dim vp As New eViewport(sh.EntityList)
			vp.Open()
			eEntity.Assign(sh, vp)
			Dim fvl As Layout = GetFirstViewableLayout(vp)
			If fvl IsNot Nothing Then vp.LayoutViewed = fvl
			vp.Close()
			Return vp
		End Function
		Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
			Dim vp As eViewport = DirectCast(e, eViewport)
			'draw the symbol
			Dim gp As GraphicsPath = New GraphicsPath
			Dim pts As ReadOnlyList(Of Vector2d) = vp.Points
			Dim arc As ArcData = Nothing
			Dim i3 As Integer
			' Points that key arcDataDict mark arc segments. When the first point is one, the walk
			' starts at index 1, and each arc consumes the following point, so the loop index is
			' advanced an extra step.
			If vp.arcDataDict.ContainsKey(pts(0)) Then i3 = 1
			For p As Integer = i3 To pts.Count - 2
				If vp.arcDataDict.ContainsKey(pts(p + 1)) Then
					arc = vp.arcDataDict.Item(pts(p + 1))
					ArcData.AddToPath(arc, gp, args.TransformPCS)
					p += 1
				Else
					gp.AddLine(args.TransformPCS.ToPCS(pts(p)), args.TransformPCS.ToPCS(pts(p + 1)))
				End If
			Next p
			' While the outline is being edited, only the path is drawn, with no fill, content or
			' icon.
			If vp.IsEditing Then
				args.Graphics.DrawPath(args.LinePen, gp)
				Exit Sub
			End If
			If vp.HatchPattern <> HatchPatternEnum.None Then
				Dim b As Brush
				If vp.HatchPattern = HatchPatternEnum.Solid Then
					b = New SolidBrush(args.FillBrush.Color)
				Else
					' Any pattern other than None and Solid is cast straight to a GDI+ HatchStyle,
					' with a transparent background so the content shows through.
					b = New Drawing2D.HatchBrush(CType(vp.HatchPattern, Drawing2D.HatchStyle), args.FillBrush.Color, Color.Transparent)
				End If
				args.Graphics.FillPath(b, gp)
				b.Dispose()
			End If
			If vp.lLayoutViewed Is Nothing Then
				' The exclamation icon at the first point marks a closed viewport that views
				' nothing; it is skipped while the viewport is open for editing.
				If Not vp.IsOpen Then
					'draw the viewport center symbol
					Dim pp As PointF = args.TransformPCS.ToPCS(vp(0))
					args.Graphics.DrawIcon(IO1.ImageInfo.GetSystemIcon(MessageBoxIcon.Exclamation), pp.X, pp.Y)
				End If
			Else
				'draw the viewing window - draw the contents of lLayoutViewed
				If Not vp.lHideContent Then
					' Child entities are drawn through the page transform combined with the
					' viewport transform. The view limit is the viewport box mapped into the
					' viewed layout, so the drawing code can cull what lies outside it.
					Dim tp As New BlockTransformProvider(args.TransformPCS, vp.Transform)
					Dim args0 As New DrawArgs(args)
					args0.TransformPCS = tp
					args0.TransformPCSPenWidth = args.TransformPCSPenWidth
					args0.ViewLimit = TransformProvider.ToLocal(vp.lTransform, vp.BoundingBox)
					args0.CustomArgs = vp
					' The graphics state is saved before clipping to the outline and restored on
					' both exit paths, so the clip never leaks into later drawing.
					Dim gs As GraphicsState = args0.Graphics.Save
					args0.Graphics.SetClip(gp, CombineMode.Intersect)
					If vp.lOverrideChildLayers OrElse vp.lLayerOverrides.Count > 0 Then args0.LayerOverride = vp
					' When printing, children are drawn as unselected printed entities, so
					' selection highlights stay off paper.
					If (args.Context And DrawContextEnum.Print) <> 0 Then args0.Context = DrawContextEnum.Unselected Or DrawContextEnum.Print
					DrawEnts(vp, Not (vp.IsOpen), args0)
					' Cancellation is honored only for a closed viewport, matching the allowCancel
					' flag passed to DrawEnts; the early exit also skips the outline.
					If (Not vp.IsOpen AndAlso CadPanel.RegenMonitor.IsMonitoring AndAlso CadPanel.RegenMonitor.CheckIfCanceled) Then
						args0.Graphics.Restore(gs)
						Exit Sub
					End If
					args0.Graphics.Restore(gs)
				End If
			End If
			' The outline is always drawn when the viewport is selected, even with DrawOutline
			' off.
			If vp.lDrawOutline OrElse (args.Context And DrawContextEnum.Selected) > 0 Then args.Graphics.DrawPath(args.LinePen, gp)
		End Sub
		''' <summary>
		''' Draws each cached in-view entity that is not hidden; when allowed, it checks the regen
		''' monitor after each one and stops once the regen is canceled.
		''' </summary>
		Protected Overridable Sub DrawEnts(ByVal vp As eViewport, ByVal allowCancel As Boolean, ByVal args0 As DrawArgs)
			For Each en As eEntity In vp.EntsInView
				If Not en.IsHidden Then eEntity.Draw(en, args0)
				If (allowCancel AndAlso en.CadPanel.RegenMonitor.IsMonitoring AndAlso en.CadPanel.RegenMonitor.CheckIfCanceled) Then _
				Exit For
			Next en
		End Sub
		''' <summary>
		''' Replaces the viewport with a plain eShape in the current entity list, carrying over the
		''' shape data and dropping the view.
		''' </summary>
		Public Overrides Function Explode(entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean
			Dim vp As eViewport = DirectCast(entity, eViewport)
			Dim s As New eShape(CadPanel.CurrentEntityList)
			s.Open()
			eEntity.Assign(vp, s)
			s.Close()
			retEntities.Add(s, False)
			Return True
		End Function
		''' <summary>
		''' Finds the layer of a sub-entity under the selection. Nested classes are queried with the
		''' selection mapped into this viewport's local space, and the first deeper hit wins.
		''' Otherwise retLayer holds the layer of the last sub-entity listed, and the result is True
		''' whenever anything was hit.
		''' </summary>
		Public Function GetNestedEntLayer(e As eEntity, sc As SelectionContext, ByRef retLayer As Layer) As Boolean Implements IcNestedLayer.GetNestedEntLayer
			'called by BlockEcs for nested layer support
			'e is my parent block
			Dim vp As eViewport = DirectCast(e, eViewport)
			Dim ent4query As New UniqueList(Of eEntity)
			If Me.Selects(vp, sc, ent4query) Then
				Dim t As Type = GetType(IcNestedLayer)
				For Each en As eEntity In ent4query
					retLayer = en.Layer
					If t.IsAssignableFrom(en.EntityClass.GetType) Then
						If DirectCast(en.EntityClass, IcNestedLayer).GetNestedEntLayer(en, SelectionContext.GetTransformedToLocal(sc, vp.Transform), retLayer) _
						Then Return True
					End If
				Next en
				Return (ent4query.Count > 0)
			End If
			Return False
		End Function
		Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
			Return New eViewport(eLst)
		End Function
		Public Function GetViewCenter(ByVal vp As eViewport) As Vector2d
			' Gives the point of the viewed layout that appears at the center of the viewport box.
			Return TransformProvider.ToLocal(vp.lTransform, vp.BoundingBox.GetCenter)
		End Function
		''' <summary>
		''' An entity counts as indexed by the box when either box contains the other; partial
		''' overlaps are not counted.
		''' </summary>
		Protected Friend Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean
			With DirectCast(e, eViewport)
				'make sure I am no bigger that the bounding box filter
				If Box.Contains(b, .BoundingBox, True) Then Return True
				'make sure the bounding box filter is not bigger than me
				If Box.Contains(.BoundingBox, b, True) Then Return True
			End With
			Return False
		End Function
		Public Overrides Function PrintInContext(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
			Return True
		End Function
		Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr, ByVal fileVersion As Version,
			ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
			MyBase.ReadClassSpecificData(e, tr, fileVersion, ioContext, errorLog)
			Dim vp As eViewport = DirectCast(e, eViewport)
			' The line holds either a layout name or the literal text Nothing, as written by
			' WriteClassSpecificData. The field is set directly, so no event is wired here;
			' OnHandleChanged attaches handlers once the entity is registered.
			Dim s As String = Reflection.ParseAssignmentString(tr.ReadLine)
			If s <> "Nothing" Then
				vp.lLayoutViewed = CadPanel.LayoutDictionary.Item(s)
			End If
			'OverrideChildLayers and DrawOutline are read in from Reflection
			'lLayerOverrides read
			If fileVersion >= New Version(1, 0, 0, 17) Then vp.lLayerOverrides.Read(tr, fileVersion, ioContext, CadPanel, "", errorLog)
			Return True
		End Function
		''' <summary>
		''' A hit on the outline itself comes first. Otherwise the line is mapped into the viewed
		''' layout and tested against each in-view entity, with suppressed entities skipped.
		''' </summary>
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
			If MyBase.Selects(e, point0, point1) Then Return True
			Dim vp As eViewport = DirectCast(e, eViewport)
			If vp.lLayoutViewed Is Nothing OrElse vp.lHideContent Then Return False
			Dim p0 As New Vector2d
			Dim p1 As New Vector2d
			Vector2d.Assign(TransformProvider.ToLocal(vp.Transform, point0), p0)
			Vector2d.Assign(TransformProvider.ToLocal(vp.Transform, point1), p1)
			For index As Integer = 0 To vp.EntsInView.Count - 1
				Dim en As eEntity = vp.EntsInView(index)
				If vp.SelectsEnt(en, p0, p1) Then Return True
			Next index
			Return False
		End Function
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
			If MyBase.Selects(e, point, radius) Then Return True
			Dim vp As eViewport = DirectCast(e, eViewport)
			If vp.lLayoutViewed Is Nothing OrElse vp.lHideContent Then Return False
			' A pick outside the outline cannot reach the content, so the radius test only runs on
			' points inside the window. The radius is mapped with the transform too.
			If Not DirectCast(vp, eShape).Contains(point, True) Then Return False
			'at this point I know the point is within the viewport
			Dim p As Vector2d = TransformProvider.ToLocal(vp.Transform, point)
			Dim r As Double = TransformProvider.ToLocal(vp.Transform, radius)
			For i As Integer = 0 To vp.EntsInView.Count - 1
				If vp.SelectsEnt(vp.EntsInView(i), p, r) Then Return True
			Next i
			Return False
		End Function
		Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
			If MyBase.Selects(e, b, crossing) Then Return True 'if the eBlockRef is selected then return true
			Dim vp As eViewport = DirectCast(e, eViewport)
			If vp.lLayoutViewed Is Nothing OrElse vp.lHideContent Then Return False
			'does the cross make contact with the viewport?
			Dim cIn As Boolean
			For Each i As Vector2d In b.GetPoints(False)
				If DirectCast(vp, eShape).Contains(i, True) Then
					cIn = True
					Exit For
				End If
			Next i
			If Not cIn Then Return False
			'does the cross contact a viewed entity when it passes through the viewport window
			Dim bBCS As BoxRotated = TransformProvider.ToLocal(vp.Transform, b)
			Dim bAABCS As New BoundingBox(bBCS.GetPoints(False))
			Dim i0 As Integer
			Dim entsInView As ReadOnlyList(Of eEntity) = vp.EntsInView
			If crossing Then
				While i0 < entsInView.Count
					Dim en As eEntity = entsInView(i0)
					If vp.SelectsEnt(en, bBCS, crossing) Then
						Return True
					End If
					i0 += 1
				End While
				Return False
			Else
				' In window mode, the result is True only when the in-view list is not empty and
				' every entity in it lies inside the box; the first miss ends the loop.
				Dim notEmpty As Boolean = entsInView.Count > 0
				Dim allSelected As Boolean
				While i0 < entsInView.Count
					Dim en As eEntity = entsInView(i0)
					allSelected = True
					If en.EntityClass.Selects(en, bBCS, crossing) Then
					Else
						notEmpty = False
						Exit While
					End If
					i0 += 1
				End While
				If allSelected AndAlso notEmpty Then Return True Else Return False
			End If
		End Function
		''' <summary>
		''' Dispatches on the selector type and reports success by whether any sub-entity was
		''' collected, so selectedSubEntities must not be Nothing here.
		''' </summary>
		Public Overloads Function Selects(ByVal vp As eViewport, ByVal sc As SelectionContext, ByRef selectedSubEntities As UniqueList(Of eEntity)) As _
		Boolean
			Select Case sc.SelectorType
				Case SelectionContext.SelectorTypeEnum.Box
					Me.Selects(vp, sc.Box, sc.Crossing, selectedSubEntities)
				Case SelectionContext.SelectorTypeEnum.Line
					Me.Selects(vp, sc.Point0, sc.Point1, selectedSubEntities)
				Case SelectionContext.SelectorTypeEnum.Point
					Me.Selects(vp, sc.Point0, sc.PickPointRadius, selectedSubEntities)
			End Select
			Return selectedSubEntities.Count > 0
		End Function
		''' <summary>
		''' With a list supplied, every hit is collected. With no list, the first hit returns True
		''' at once.
		''' </summary>
		Overloads Function Selects(ByVal vp As eViewport, ByVal point0 As Vector2d, ByVal point1 As Vector2d, _
		<Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(Nothing)> _
		ByRef selectedSubEntities As UniqueList(Of eEntity)) As Boolean
			If vp.lLayoutViewed Is Nothing Then Return False
			Dim p0 As New Vector2d
			Dim p1 As New Vector2d
			Vector2d.Assign(TransformProvider.ToLocal(vp.Transform, point0), p0)
			Vector2d.Assign(TransformProvider.ToLocal(vp.Transform, point1), p1)
			For index As Integer = 0 To vp.EntsInView.Count - 1
				Dim en As eEntity = vp.EntsInView(index)
				If vp.SelectsEnt(en, p0, p1) Then
					Selects = True
					If selectedSubEntities Is Nothing Then Exit Function
					selectedSubEntities.Add(en)
				End If
			Next index
		End Function
		Overloads Function Selects(ByVal vp As eViewport, ByVal point As Vector2d, ByVal radius As Double, _
		<Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(Nothing)> _
		ByRef selectedSubEntities As UniqueList(Of eEntity)) As Boolean
			If vp.lLayoutViewed Is Nothing Then Return False
			Dim p As Vector2d = TransformProvider.ToLocal(vp.Transform, point)
			Dim r As Double = TransformProvider.ToLocal(vp.Transform, radius)
			For index As Integer = 0 To vp.EntsInView.Count - 1
				Dim en As eEntity = vp.EntsInView(index)
				If vp.SelectsEnt(en, p, r) Then
					Selects = True
					If selectedSubEntities Is Nothing Then Exit Function
					selectedSubEntities.Add(en)
				End If
			Next index
		End Function
		Overloads Function Selects(ByVal vp As eViewport, ByVal b As IBox, ByVal crossing As Boolean,
		<Runtime.InteropServices.Optional, Runtime.InteropServices.DefaultParameterValue(Nothing)> _
		ByRef selectedSubEntities As UniqueList(Of eEntity)) As Boolean
			' Without visible content, only the viewport's own shape can be selected.
			If vp.lLayoutViewed Is Nothing OrElse vp.lHideContent Then Return MyBase.Selects(vp, b, crossing)
			Dim bBCS As BoxRotated = TransformProvider.ToLocal(vp.Transform, b)
			Dim bAABCS As New BoundingBox(bBCS.GetPoints(False))
			'does the cross make contact with the viewport?
			Dim cIn As Boolean
			For Each i As Vector2d In b.GetPoints(False)
				If DirectCast(vp, eShape).Contains(i, True) Then
					cIn = True
					Exit For
				End If
			Next i
			If Not cIn Then Return False
			Dim en As eEntity
			Dim index As Integer
			Dim entsInView As ReadOnlyList(Of eEntity) = vp.EntsInView
			If crossing Then
				While index < entsInView.Count
					en = entsInView(index)
					If vp.SelectsEnt(en, bBCS, crossing) Then
						Selects = True
						If selectedSubEntities Is Nothing Then Exit Function
						selectedSubEntities.Add(en)
					End If
					index += 1
				End While
				Exit Function
			Else
				' In window mode with a list, every entity inside the box is collected. The return
				' value is True only when all in-view entities were inside and there was at least
				' one.
				Dim notEmpty As Boolean = entsInView.Count > 0
				Dim allSelected As Boolean
				While index < entsInView.Count
					en = entsInView(index)
					allSelected = True
					If en.EntityClass.Selects(en, bBCS, crossing) Then
						If selectedSubEntities IsNot Nothing Then selectedSubEntities.Add(en)
					Else
						notEmpty = False
						If selectedSubEntities Is Nothing Then Exit While
					End If
					index += 1
				End While
				If allSelected AndAlso notEmpty Then Return True Else Return False
			End If
		End Function
		''' <summary>
		''' An open viewport is skipped so the user cannot snap to the entity being edited. Snaps to
		''' content only count when the point lies inside the outline.
		''' </summary>
		Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
			If e.IsOpen Then Return False 'never try to snap to an open entity
			Dim snapped As Boolean = MyBase.Snap(e, sc)
			Dim vp As eViewport = DirectCast(e, eViewport)
			If vp.lLayoutViewed Is Nothing OrElse vp.lHideContent Then Return snapped
			If Not vp.Contains(sc.PointToConstrain, True) Then Return False
			' The viewport is pushed as a block reference so nested snaps are mapped back through
			' its transform, and it is popped once all children are tried.
			sc.StackBlockReference(vp)
			Dim entsInView As ReadOnlyList(Of eEntity) = vp.EntsInView
			For Each en As eEntity In entsInView
				If vp.SnapEnt(en, sc) Then snapped = True
			Next en
			sc.PopBlockReference()
			' A successful content snap also offers the view's translation point as an insertion
			' snap.
			If snapped AndAlso sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
				sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, vp.Transform.TranslationVector, vp))
			End If
			Return snapped
		End Function
		''' <summary>
		''' Writes the layout name line and then the override list, in the same order
		''' ReadClassSpecificData reads them.
		''' </summary>
		Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As IO.TextWriter, ByVal ioContext As IOContextEnum)
			MyBase.WriteClassSpecificData(e, tw, ioContext)
			With DirectCast(e, eViewport)
				If .lLayoutViewed Is Nothing Then tw.WriteLine("LayoutViewed = Nothing") Else _
				tw.WriteLine("LayoutViewed = " & .lLayoutViewed.Name)
				'do not write the transform
				'view window write
				.lLayerOverrides.Write(tw, ioContext)
			End With
		End Sub
		Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
			Dim childVp As eViewport = DirectCast(child, eViewport)
			Dim parentVp As eViewport = DirectCast(parent, eViewport)
			'It is critical that the invokation of the immediately below statement works properly
			'eentityBaseclass impliments handlechangeevents for nested entities using geometry code - i have not done that here
			'so it is important to keep the nested transform current with the parent transform when the entity is not registered
			'or the cadpanel is suspending geometry event handling.
			childVp.Transform.SetMatrix(Vector2d.GetMirrored(parentVp.Transform.Matrix, point0, point1))
			MyBase.Mirror(parent, child, point0, point1)
		End Sub
		Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, ByVal centerPoint As Vector2d, angle As Double)
			Dim childVp As eViewport = DirectCast(child, eViewport)
			Dim parentVp As eViewport = DirectCast(parent, eViewport)
			' The same rule as Mirror: the content matrix is rotated about the same center before
			' the outline.
			childVp.Transform.SetMatrix(Vector2d.GetRotated(parentVp.Transform.Matrix, centerPoint, angle))
			MyBase.Rotate(parent, child, centerPoint, angle)
		End Sub
		Public Overrides Sub Scale(parent As IeEntity, child As IeEntity, ByVal basePoint As Vector2d, factor As Double)
			Dim childVp As eViewport = DirectCast(child, eViewport)
			Dim parentVp As eViewport = DirectCast(parent, eViewport)
			' Scaling the matrix about basePoint keeps the content at the same scale relative to
			' the enlarged or shrunk outline.
			childVp.Transform.SetMatrix(Vector2d.GetScaled(parentVp.Transform.Matrix, basePoint, factor))
			MyBase.Scale(parent, child, basePoint, factor)
		End Sub
		Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)
			Dim childVp As eViewport = DirectCast(child, eViewport)
			Dim parentVp As eViewport = DirectCast(parent, eViewport)
			' With MoveView on, the matrix moves by each component of v minus its FromLocal
			' mapping, which is zero at scale 1. With MoveView off, the matrix moves by the full
			' v, carrying the content with the outline.
			If lMoveView Then
				If parentVp.Transform.Scale <> 1 Then 'no translation required at a scale of 1
					Dim v0 As New Vector2d(v(0) - TransformProvider.FromLocal(parentVp.Transform, v(0)), v(1) - TransformProvider.FromLocal(parentVp.Transform, v(1)))
					childVp.Transform.SetMatrix(Vector2d.GetTranslated(parentVp.Transform.Matrix, v0))
				End If
			Else
				childVp.Transform.SetMatrix(Vector2d.GetTranslated(parentVp.Transform.Matrix, v))
			End If
			MyBase.Translate(parent, child, v)
		End Sub
		Public Overrides Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d)
			With DirectCast(e, eViewport)
				' The single-entity form follows the same MoveView rule as the parent and child
				' form, applied to the viewport's own transform.
				If lMoveView Then
					If .Transform.Scale <> 1 Then 'no translation required at a scale of 1
						Dim v0 As New Vector2d(v(0) - TransformProvider.FromLocal(.Transform, v(0)), v(1) - TransformProvider.FromLocal(.Transform, v(1)))
						.Transform.SetMatrix(Vector2d.GetTranslated(.Transform.Matrix, v0))
					End If
				Else
					.Transform.SetMatrix(Vector2d.GetTranslated(.Transform.Matrix, v))
				End If
			End With
			MyBase.Translate(e, v)
		End Sub
	End Class
#End Region 'Nested Types
End Class
