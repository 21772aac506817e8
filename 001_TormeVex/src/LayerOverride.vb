' Holds an editable copy of one Layer's drawing settings: colours, background brushes, dash and
' compound line patterns, caps, joins, width, and the frozen and off flags. MatchTo loads the
' values from a layer or another override, and every constructor except the parameterless one and
' the Layer setter call it. Each setter that records a change goes through OnChanged, which clears
' IsPristine and raises Changed. IsPristine tells callers whether the override still equals its
' layer, and LayerOverrideList skips pristine entries when drawing. Read and Write go through
' CadPanel's property reader and writer using LayerOverrideList.ioProps.
Imports System.Drawing.Drawing2D

Imports MainClassLibrary

Public Class LayerOverride
Implements ILayer,IRaisesObjectChangedEvent
	''' <summary>
	''' This instance owns both brushes: MatchTo replaces them with clones of the source's brushes
	''' and disposes the previous ones.
	''' </summary>
	Private lBackBrush As SolidBrush
	Private lBackBrushAlternate As SolidBrush
	Private lCadPanel As CadPanel
	Private lColor As Color
	Private lColorAlternate As Color
	Private lCompoundType As Layer.CompoundLineEnum = Layer.CompoundLineEnum.Single
	''' <summary>
	''' MatchTo sets this to Nothing when CompoundType is Single and to a private clone of the
	''' source's array otherwise.
	''' </summary>
	Private lCompoundArray() As Single
	Private lDashCap As Drawing2D.DashCap
	''' <summary>
	''' Nothing after MatchTo from a Continuous source; rebuilt from style, width and scale whenever
	''' one of those three changes.
	''' </summary>
	Private lDashPatternArray() As Single
	Private lDashScale As Single = 1.0F
	Private lDashStyle As Layer.DashStyleEnum = Layer.DashStyleEnum.Continuous
	Private lEndCaps As LineCap
	Private lIsFrozen As Boolean
	Private lIsNoPlot As Boolean
	Private lIsOff As Boolean
	''' <summary>
	''' True only between a MatchTo whose source is the owning layer (or a successful MatchesLayer)
	''' and the next OnChanged.
	''' </summary>
	Private lIsPristine As Boolean
	Private lLayer As Layer
	Private lLineCount As Integer = 1
	Private lLineJoin As Drawing2D.LineJoin
	Private lWidth As Single = 0.5F

Public Event Changed( sender As Object, e As ObjectChangedEventArgs) _
	Implements IRaisesObjectChangedEvent.Changed
	Public ReadOnly Property BackBrush As SolidBrush Implements ILayer.BackBrush
		Get
			Return lBackBrush
		End Get
	End Property
	Public ReadOnly Property BackBrushAlternate As SolidBrush Implements ILayer.BackBrushAlternate
		Get
			Return lBackBrushAlternate
		End Get
	End Property
	Public Property BackColor As Color Implements ILayer.BackColor
		Get
			Return lBackBrush.Color
		End Get
		Set(value As Color)
			lBackBrush.Color = value
			OnChanged(New ObjectChangedEventArgs(Me,"BackColor"))
		End Set
	End Property
	Public Property BackColorAlternate As Color Implements ILayer.BackColorAlternate
		Get
			Return lBackBrushAlternate.Color
		End Get
		Set(value As Color)
			lBackBrushAlternate.Color = value
			OnChanged(New ObjectChangedEventArgs(Me,"BackColorAlternate"))
		End Set
	End Property
	Public ReadOnly Property CadPanel As CadPanel Implements ILayer.CadPanel
		Get
			Return lCadPanel
		End Get
	End Property
	Public Property Color As Color Implements ILayer.Color
		Get
			Return lColor
		End Get
		Set(value As Color)
			' An equal value returns before OnChanged, so no event fires and IsPristine is kept.
			If value = lColor Then Return
			lColor = value
			OnChanged(New ObjectChangedEventArgs(Me,"Color"))
		End Set
	End Property
	Public Property ColorAlternate As Color Implements ILayer.ColorAlternate
		Get
			Return lColorAlternate
		End Get
		Set(value As Color)
			If value = lColorAlternate Then Return
			lColorAlternate = value
			OnChanged(new ObjectChangedEventArgs(Me,"ColorAlternate"))
		End Set
	End Property
	''' <summary>
	''' The getter builds a new ColorSet each time, so editing the returned object changes nothing
	''' here. The setter goes through the four property setters and can raise up to four Changed
	''' events.
	''' </summary>
	Public Property ColorSet As ColorSet
		Get
			Dim c As New ColorSet(Color,BackColor,ColorAlternate,BackColorAlternate)
			Return c
		End Get
		Set(value As ColorSet)
			Color = value.ForeColor
			BackColor = value.BackColor
			ColorAlternate = value.ForeColorAlternate
			BackColorAlternate = value.BackColorAlternate
		End Set
	End Property
	Private ReadOnly Property ILayer_CompoundArray As Single() Implements ILayer.CompoundArray
		Get
			Return lCompoundArray
		End Get
	End Property
	Public Property CompoundType As Layer.CompoundLineEnum Implements ILayer.CompoundType
		Get
			Return lCompoundType
		End Get
		Set(value As Layer.CompoundLineEnum)
			If value = lCompoundType Then Return
			lCompoundType = value
			' lLineCount is passed in, and only MatchTo sets lLineCount here.
			Layer.UpdateCompoundLineArray( lCompoundType,lCompoundArray,lLineCount) 
			OnChanged(new ObjectChangedEventArgs(Me,"CompoundType"))
		End Set
	End Property
	Public Property DashCap As DashCap Implements ILayer.DashCap
		Get
			Return lDashCap
		End Get
		Set(value As DashCap)
			If value = lDashCap Then Return
			lDashCap = value
			OnChanged(New ObjectChangedEventArgs(Me,"DashCap"))
		End Set
	End Property
	Public Property DashScale As Single Implements ILayer.DashScale
		Get
			Return lDashScale
		End Get
		Set(value As Single)
			' A zero or negative scale throws instead of being ignored. A valid change rebuilds
			' the dash pattern because its lengths depend on the scale.
			If value <= 0 Then
				Throw New Exception("Value must be greater than zero.")
			End If
			If value = lDashScale Then Return
			lDashScale = value
			Layer.UpdateDashPatternArray(lDashStyle,lWidth,lDashScale,lDashPatternArray)
			OnChanged(New ObjectChangedEventArgs(Me,"DashScale"))
		End Set
	End Property
	Private ReadOnly Property ILayer_DashPatternArray As Single() Implements ILayer.DashPatternArray 
		Get
			Return lDashPatternArray
		End Get 
	End Property
	Public Property DashStyle As Layer.DashStyleEnum Implements ILayer.DashStyle
		Get
			Return lDashStyle
		End Get
		Set(value As Layer.DashStyleEnum)
			If value = lDashStyle Then Return
			lDashStyle = value
			Layer.UpdateDashPatternArray( lDashStyle,lWidth,lDashScale,lDashPatternArray)
			OnChanged(New ObjectChangedEventArgs(Me,"DashStyle"))
		End Set
	End Property
	Public Property EndCaps As LineCap Implements ILayer.EndCaps
		Get
			Return lEndCaps
		End Get
		Set(value As LineCap)
			If value = lEndCaps Then Return
			lEndCaps = value
			OnChanged(New ObjectChangedEventArgs(Me,"EndCaps"))
		End Set
	End Property
	Public Property IsFrozen As Boolean Implements ILayer.IsFrozen
		Get
			Return lIsFrozen
		End Get
		Set(value As Boolean)
			If value = lIsFrozen Then Return
			lIsFrozen = value
			' Freezing deselects the entities that FilterOnLayer matches before Changed is raised.
			' Unfreezing leaves the selection as it is.
			If lIsFrozen Then CadPanel.DeselectEntities( AddressOf FilterOnLayer,True)
			OnChanged(New ObjectChangedEventArgs(Me,"IsFrozen"))
		End Set
	End Property
	Public Property IsOff As Boolean Implements ILayer.IsOff
		Get
			Return lIsOff
		End Get
		Set(value As Boolean)
			If value = lIsOff Then Return
			lIsOff = value
			' Switching off deselects entities the same way as freezing.
			If lIsOff Then CadPanel.DeselectEntities( AddressOf FilterOnLayer,True)
			OnChanged(New ObjectChangedEventArgs(Me,"IsOff"))
		End Set
	End Property
	''' <summary>
	''' This property is not part of ILayer, so MatchTo does not copy it and neither layer
	''' comparison checks it. The list's draw checks read it.
	''' </summary>
	Public Property IsNoPlot As Boolean
		Get
			Return lIsNoPlot
		End Get
		Set(value As Boolean)
			lIsNoPlot = value
			OnChanged(New ObjectChangedEventArgs(Me,"IsNoPlot"))
		End Set
	End Property

	Public ReadOnly Property IsPristine As Boolean
		Get
			Return lIsPristine
		End Get
	End Property
	Public Property Layer As Layer
		Get
			Return lLayer
		End Get
		Set(value As Layer)
			' Assigning the layer runs MatchTo, which copies all of the layer's settings over the
			' current ones and leaves the override pristine. Set the layer before any property
			' that should differ from it.
			lLayer = value
			MatchTo(value)
		End Set
	End Property
	Public ReadOnly Property LineCount As Integer Implements ILayer.LineCount
		Get
			Return lLineCount
		End Get 
	End Property
	Public Property LineJoin As Drawing2D.LineJoin Implements ILayer.LineJoin
		Get
			Return lLineJoin
		End Get
		Set(value As Drawing2D.LineJoin)
			If value = lLineJoin Then Return
			lLineJoin = value
			OnChanged(New ObjectChangedEventArgs(Me,"LineJoin"))
		End Set
	End Property
	Public Property Width As Single Implements ILayer.Width
		Get
			Return lWidth
		End Get
		Set(value As Single)
			Dim le As LayerDictionary = Layer.Owner
			' A width whose scaled value exceeds 0.2 is silently dropped. With a
			' LineWidthUnitsScale of 1, 0.3 is ignored and 0.15 is stored. Layer and its Owner
			' must already be set.
			If value * le.LineWidthUnitsScale > 0.2 Then Return
			If value = lWidth Then Return
			lWidth = value
			Layer.UpdateDashPatternArray(lDashStyle,lWidth,lDashScale,lDashPatternArray)
			OnChanged(New ObjectChangedEventArgs(Me,"Width"))
		End Set
	End Property

	''' <summary>
	''' Compares each field with the owning layer and has no side effects. Widths and scales are
	''' compared exactly, so a value that differs only by rounding counts as a mismatch.
	''' </summary>
	Public Shared Function CheckMatchesLayer( lor As LayerOverride) As Boolean
		Dim la As Layer = lor.Layer
		If la.IsFrozen <> lor.lIsFrozen Then Return False
		If la.IsOff <> lor.lIsOff Then Return False
		If la.CompoundType <> lor.lCompoundType Then Return False
		If la.DashCap <> lor.lDashCap Then Return False
		If la.DashScale <> lor.lDashScale Then Return False
		If la.DashStyle <> lor.lDashStyle Then Return False
		If la.EndCaps <> lor.lEndCaps Then Return False
		If la.LineCount <> lor.lLineCount Then Return False
		If la.LineJoin <> lor.lLineJoin Then Return False
		If la.Width <> lor.lWidth Then Return False

		If Not Color1.Equal(la.Color,lor.lColor) Then Return False
		If Not Color1.Equal(la.ColorAlternate,lor.lColorAlternate) Then Return False
		If Not Color1.Equal(la.BackColor,lor.BackColor) Then Return False
		If Not Color1.Equal(la.BackColorAlternate,lor.BackColorAlternate) Then Return False
		Return True
	End Function
	''' <summary>
	''' The new instance copies the layer first and this override second. It ends up with this
	''' override's values, its own copies of the brushes and arrays, and IsPristine set to False.
	''' </summary>
	Public Function Clone() As LayerOverride
		Dim lor As New LayerOverride(Layer)
		lor.MatchTo(Me)
		Return lor
	End Function
	''' <summary>
	''' Reference comparison, true only for entities on this exact Layer object. IsFrozen and IsOff
	''' pass it to DeselectEntities.
	''' </summary>
	Public Function FilterOnLayer( e As IeEntity) As Boolean
		Return e.Layer Is Layer
	End Function
	Public Sub MatchTo( source As ILayer)
		Dim lo As ILayer = source
		' The clones are taken before the old brushes are disposed, so MatchTo(Me) clones live
		' brushes rather than disposed ones.
		Dim newBack As SolidBrush = CType(lo.BackBrush.Clone,SolidBrush)
		Dim newBackAlternate As SolidBrush = CType(lo.BackBrushAlternate.Clone,SolidBrush)
		If lBackBrush IsNot Nothing Then lBackBrush.Dispose()
		If lBackBrushAlternate IsNot Nothing Then lBackBrushAlternate.Dispose()
		lBackBrush = newBack
		lBackBrushAlternate = newBackAlternate
		' Values go straight into the fields and bypass the setters. No per-property events fire,
		' and the Width limit, DashScale check and deselection are not applied. lLayer is left
		' unchanged.
		lCadPanel = lo.CadPanel
		lColor = lo.Color
		lColorAlternate = lo.ColorAlternate
		lCompoundType = lo.CompoundType
		lDashCap = lo.DashCap
		lDashScale = lo.DashScale
		lDashStyle = lo.DashStyle
		lEndCaps =  lo.EndCaps
		lIsFrozen = lo.IsFrozen
		lIsOff = lo.IsOff
		lLineCount = lo.LineCount
		lLineJoin = lo.LineJoin
		lWidth = lo.Width

		' Cloning the arrays keeps this override from sharing them with the source.
		If lo.CompoundType = Layer.CompoundLineEnum.Single Then
			lCompoundArray = Nothing
		Else
			lCompoundArray = DirectCast(lo.CompoundArray.Clone,Single())
		End If
		If lo.DashStyle = Layer.DashStyleEnum.Continuous Then
			lDashPatternArray = Nothing
		Else
			lDashPatternArray = DirectCast(lo.DashPatternArray.Clone,Single())
		End If
		' A single Reset event stands for all the copied values. IsPristine is assigned afterwards
		' because OnChanged clears it. It becomes True only when the source is the owning layer
		' object itself.
		OnChanged(New ObjectChangedEventArgs(Me,"Reset"))
		lIsPristine = (source Is lLayer)
	End Sub
	''' <summary>
	''' Makes the same comparisons as CheckMatchesLayer, but a full match also marks the override
	''' pristine. Purge relies on it.
	''' </summary>
	Public Shared Function MatchesLayer( lor As LayerOverride) As Boolean
		Dim la As Layer = lor.Layer
		If Not Color1.Equal(lor.BackColor,la.BackColor) Then Return False
		If Not Color1.Equal(lor.BackColorAlternate,la.BackColorAlternate)Then Return False
		If Not Color1.Equal(lor.lColor,la.Color) Then Return False
		If Not Color1.Equal(lor.lColorAlternate,la.ColorAlternate)Then Return False
		If lor.lCompoundType <> la.CompoundType Then Return False
		If lor.lDashCap <> la.DashCap Then Return False
		If lor.lDashScale <> la.DashScale Then Return False
		If lor.lDashStyle <> la.DashStyle Then Return False
		If lor.lEndCaps <> la.EndCaps Then Return False
		If lor.lIsFrozen <> la.IsFrozen Then Return False
		If lor.lIsOff <> la.IsOff Then Return False
		If lor.lLineCount <> la.LineCount Then Return False
		If lor.lLineJoin <> la.LineJoin Then Return False
		If lor.lWidth <> la.Width Then Return False
		lor.lIsPristine = True
		Return True
	End Function
	''' <summary>
	''' Leaves the layer, CadPanel and both brushes as Nothing. Layer must be assigned before any
	''' colour, brush or width member is used.
	''' </summary>
	Public Sub New()
	End Sub
	Public Sub New( la As Layer)
		lLayer = la
		MatchTo(la)
	End Sub
	''' <summary>
	''' The result is never pristine, because the MatchTo source is an override and not the layer
	''' itself.
	''' </summary>
	Public Sub New( lor As LayerOverride)
		lLayer = lor.lLayer
		MatchTo(lor)
	End Sub
	''' <summary>
	''' Every recorded change passes through here, so a raised Changed event always means IsPristine
	''' is now False.
	''' </summary>
	Sub OnChanged(e As ObjectChangedEventArgs)
		lIsPristine = False
		RaiseEvent Changed(Me,e)
	End Sub
	''' <summary>
	''' lor must already exist, because its CadPanel is passed to the reader together with the
	''' ioProps names.
	''' </summary>
	Public Shared Sub Read( ByRef lor As LayerOverride,sr As IO1.Rdr,fileVersion As Version,ioContext As IOContextEnum,
					 ByRef header As String,ByRef errLog As String)
		CadPanel.ReadPropertyValues(sr,lor.CadPanel,ioContext,lor,LayerOverrideList.ioProps)
	End Sub
	Public Overrides Function ToString() As String
		Return lLayer.ToString
	End Function
	Public Shared Sub Write( lor As LayerOverride,sw As IO.TextWriter,ioContext As IOContextEnum)
		CadPanel.WritePropertyValues(sw,lor.CadPanel,ioContext,lor,LayerOverrideList.ioProps)
	End Sub
End Class
