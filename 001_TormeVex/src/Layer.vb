' Defines a drawing layer that holds line and fill colors, an alternate color set for the panel's
' alternate display, width, dash, compound-line, cap and join settings, and the frozen, off,
' locked and no-plot flags. Each property setter that checks the edit state throws unless the
' layer was first opened with Open, and Close ends that edit window. Dash pattern and compound
' arrays are rebuilt by shared helpers whenever the style, scale, width or compound type changes.
' GetPen, GetPenSparse and GetBrush turn a layer and its draw context into new GDI+ pens and
' brushes. MacroSetColors derives whole color sets from one line color, and RunLayerTest builds
' sample layers and layouts for visual comparison.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Math
Imports MainClassLibrary
Imports MainClassLibrary.Color1
Imports MainClassLibrary.Math1
Imports MainClassLibrary.Vector
Imports MainClassLibrary.IO1

''' <summary>
''' Layers sort by name through both CompareTo methods, while FilterOnLayer matches entities to a
''' layer by reference with Is.
''' </summary>
Public Class Layer
    Implements System.IComparable, System.IComparable(Of Layer), ILayer, IReference

    ''' <summary>
    ''' Each value maps to one Case in MacroSetColors, which only rewrites the four colors passed to
    ''' it ByRef; storing them on a layer is up to the caller.
    ''' </summary>
    Public Enum ColorMacroEnum
        ''' <summary> Overrides user settings of preset colors.
        ''' Computes the primary back color from the primary line color, and the
        ''' alternate line and back colors as inverted, darkened grayscale versions
        ''' of the primary colors, made opaque against the panel color.</summary>
        Auto
        ''' <summary>Same as Auto except the alternate colors keep their
        ''' transparency.</summary>
        AutoWithTransparency
        ''' <summary>Sets the primary back color and both alternate colors to the
        ''' primary line color.</summary>
        Uniform
        ''' <summary>Sets alternate colors from the primary colors.</summary>
        AssignPrimaryToAlt
        ''' <summary>Sets primary colors from the alternate colors.</summary>
        AssignAltToPrimary
        ''' <summary>Blends the primary line and back colors with the panel back
        ''' color, or with the panel fore color when the panel displays alternate
        ''' colors, to remove any translucency.
        ''' </summary>
        OpaquePrimary
        ''' <summary>Same as OpaquePrimary except for the alternate colors, blended
        ''' with the panel fore color, or with the back color when the panel
        ''' displays alternate colors.
        ''' </summary>
        OpaqueAlt
        ''' <summary>Change primary line and back colors to grayscale.</summary>
        GrayscalePrimary
        ''' <summary>Change alternate line and back colors to grayscale.</summary>
        GrayscaleAlt
    End Enum

    ''' <summary>
    ''' Values start at 1, so zero matches no member; UpdateDashPatternArray treats every value
    ''' other than Continuous as dashed and gives unlisted values a one-element pattern.
    ''' </summary>
    Public Enum DashStyleEnum
        Continuous = 1
        Dot = 2
        ShortDash = 3
        MediumDash = 4
        LongDash = 5
        DashDot = 6
        DashDoubleDot = 7
        LongDashDot = 8
        LongDashShortDash = 9
    End Enum

    ''' <summary>
    ''' The numeric values are borrowed from LineCap members to get 0 through 3;
    ''' UpdateCompoundLineArray turns each into a GDI+ compound array and a line count of 1, 3, 5 or
    ''' 7.
    ''' </summary>
    Public Enum CompoundLineEnum
        [Single] = LineCap.Flat '0
        [Double] = LineCap.Square '1
        Triple = LineCap.Square + 1 '2
        Quadruple = LineCap.Square + 2 '3
    End Enum

    ''' <summary>
    ''' Flag values. GetPen and GetBrush test the Highlight bit and then Xor it away, so they only
    ''' recognize Highlight combined with one of Selected, SelectedTemp, SelectedPreview or Snap;
    ''' without the Highlight bit the layer's own colors are used.
    ''' </summary>
    Public Enum PenTypeEnum
        [Default] = 0
        Highlight = 1
        Selected = 2
        SelectedTemp = 4
        SelectedPreview = 8
        Snap = 16
    End Enum

    ''' <summary>
    ''' Fill brushes for the primary and alternate display, owned by the layer: BackBrush and
    ''' BackBrushAlternate hand them out directly, GetBrush hands out clones, and MatchTo replaces
    ''' and disposes them.
    ''' </summary>
    Private lBackBrush As SolidBrush
    Private lBackBrushAlternate As SolidBrush
    Private lCadPanel As CadPanel
    Private lIOIndex As Integer
    ''' <summary>
    ''' Edit gate: false after construction, set by Open and cleared by Close; each setter that
    ''' checks it throws while it is false.
    ''' </summary>
    Private lIsOpen As Boolean
    Private lIsFrozen As Boolean
    Private lIsNoPlot As Boolean
    Private lIsOff As Boolean
    Private lIsLocked As Boolean
    Private lName As String
    ''' <summary>
    ''' LineWidthTyp matches the 0.005 default width the constructors pass to Init, and RunLayerTest
    ''' uses it as its middle sample width.
    ''' </summary>
    Public Const LineWidthMin As Double = 0.0001
    Public Const LineWidthTyp As Double = 0.005
    ''' <summary>
    ''' The dictionary passed to the constructor; the Width setter casts it back to LayerDictionary
    ''' to read LineWidthUnitsScale.
    ''' </summary>
    Private lOwner As IReferenceDictionary

    Public Event Closed As ObjectChangedEventHandler
    Public Event Changed As ObjectChangedEventHandler Implements IReference.Changed
    Public Event NameValidating As ValidatingEventHandler Implements IReference.NameValidating
    Public Event NameValidated As ValidatingEventHandler Implements IReference.NameValidated
    Public Event NameNotValidated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
    Public Event Opened As EventHandler Implements IReference.Opened

    Private lOwnerSave As Boolean
    Private lColor As Color
    Private lColorAlternate As Color
    Private lCompoundType As CompoundLineEnum = CompoundLineEnum.Single
    ''' <summary>
    ''' Nothing for the Single compound type, otherwise the GDI+ band array from
    ''' UpdateCompoundLineArray, always set together with lLineCount.
    ''' </summary>
    Private lCompoundArray() As Single
    Private lDashCap As DashCap
    ''' <summary>
    ''' Dash lengths in multiples of pen width, as GDI+ reads them, already scaled by lDashScale and
    ''' the width factor; UpdateDashPatternArray writes it only for dashed styles, so a switch to
    ''' Continuous leaves the previous array in place.
    ''' </summary>
    Private lDashPatternArray() As Single
    Private lDashScale As Single = 1.0F
    Private lDashStyle As DashStyleEnum = DashStyleEnum.Continuous
    Private lEndCaps As LineCap
    ''' <summary>
    ''' Shared, lazily created pens returned by SelectedPen and SelectedTempPen; one instance per
    ''' display mode serves every layer.
    ''' </summary>
    Private Shared lSelectedPen As Pen
    Private Shared lSelectedPenAlt As Pen
    Private Shared lSelectedTempPen As Pen
    Private Shared lSelectedTempPenAlt As Pen
    ''' <summary>
    ''' Count of bands plus gaps across a compound line (1, 3, 5 or 7); GetPen multiplies the layer
    ''' width by it so each drawn band keeps the layer width.
    ''' </summary>
    Private lLineCount As Integer = 1
    Private lLineJoin As LineJoin = Drawing2D.LineJoin.Round
    Protected lWidth As Single = 0.5F

    ''' <summary>
    ''' Shared highlight colors for all layers, each paired with an alternate-display twin; the line
    ''' colors use alpha 150 and the fills alpha 100, or 50 for snap, so they are translucent. Only
    ''' the snap pair differs between primary and alternate.
    ''' </summary>
    Private Shared selectedColor As Color = Drawing.Color.FromArgb(150, 38, 117, 255)
    Private Shared selectedColorAlt As Color = Drawing.Color.FromArgb(150, 38, 117, 255)
    Private Shared selectedBackColor As Color = Drawing.Color.FromArgb(100, 38, 117, 255)
    Private Shared selectedBackColorAlt As Color = Drawing.Color.FromArgb(100, 38, 117, 255)
    Private Shared selectedPreviewColor As Color = Drawing.Color.FromArgb(150, 231, 154, 60)
    Private Shared selectedPreviewColorAlt As Color = Drawing.Color.FromArgb(150, 231, 154, 60)
    Private Shared selectedPreviewBackColor As Color = Drawing.Color.FromArgb(100, 231, 154, 60)
    Private Shared selectedPreviewBackColorAlt As Color = Drawing.Color.FromArgb(100, 231, 154, 60)
    Private Shared selectedTempColor As Color = Drawing.Color.FromArgb(150, 63, 231, 60)
    Private Shared selectedTempColorAlt As Color = Drawing.Color.FromArgb(150, 63, 231, 60)
    Private Shared selectedTempBackColor As Color = Drawing.Color.FromArgb(100, 63, 231, 60)
    Private Shared selectedTempBackColorAlt As Color = Drawing.Color.FromArgb(100, 63, 231, 60)
    Private Shared snapColor As Color = Drawing.Color.FromArgb(150, 255, 255, 0)
    Private Shared snapColorAlt As Color = Drawing.Color.FromArgb(150, 244, 244, 37)
    Private Shared snapBackColor As Color = Drawing.Color.FromArgb(50, 255, 255, 0)
    Private Shared snapBackColorAlt As Color = Drawing.Color.FromArgb(50, 244, 244, 37)

    ''' <summary>
    ''' Each overload forwards to Init with defaults for whatever it omits: white line color, width
    ''' 0.005, continuous dash and single compound line. The new layer is closed, so its checked
    ''' setters throw until Open is called.
    ''' </summary>
    Public Sub New(ByVal dict As LayerDictionary)
        Init(dict, "", Drawing.Color.White, 0.005F, DashStyleEnum.Continuous, CompoundLineEnum.Single)
    End Sub

    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String)
        Init(dict, name, Drawing.Color.White, 0.005F, DashStyleEnum.Continuous, CompoundLineEnum.Single)
    End Sub

    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String, ByVal lineColor As Color)
        Init(dict, name, lineColor, 0.005F, DashStyleEnum.Continuous, CompoundLineEnum.Single)
    End Sub

    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String, ByVal lineColor As Color,
    ByVal lineWidth As Single)
        Init(dict, name, lineColor, lineWidth, DashStyleEnum.Continuous, CompoundLineEnum.Single)
    End Sub

    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String, ByVal lineColor As Color,
    ByVal lineWidth As Single, ByVal dashStyle As DashStyleEnum)
        Init(dict, name, lineColor, lineWidth, dashStyle, CompoundLineEnum.Single)
    End Sub

    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String, ByVal lineColor As Color,
    ByVal lineWidth As Single, ByVal dashStyle As DashStyleEnum, ByVal compoundType As CompoundLineEnum)
        Init(dict, name, lineColor, lineWidth, dashStyle, compoundType)
    End Sub

    ''' <summary>
    ''' Replaces the two back colors Init derived from the line color: the primary fill becomes
    ''' backColor and the alternate fill its luminescence-inverted grayscale, while the alternate
    ''' line color from the Auto macro is kept. The brushes are written directly, so no Changed
    ''' event is raised.
    ''' </summary>
    Public Sub New(ByVal dict As LayerDictionary, ByVal name As String, ByVal lineColor As Color,
    ByVal backColor As Color, ByVal lineWidth As Single, ByVal dashStyle As DashStyleEnum)
        Init(dict, name, lineColor, lineWidth, dashStyle, CompoundType)
        lBackBrush.Color = backColor
        lBackBrushAlternate.Color = Color1.Grayscale(Color1.InvertLuminescence(backColor))
    End Sub

    ''' <summary>
    ''' Shared setup for every constructor, and its order matters: the compound and dash arrays are
    ''' built from the fields set just above, and both brushes must exist before MacroSetColors
    ''' receives their Color properties ByRef. Visual Basic writes the macro's results back into
    ''' those properties and into lColorAlternate after the call. lColor is assigned directly
    ''' because only the lineColor parameter is passed.
    ''' </summary>
    Private Sub Init(ByVal dict As LayerDictionary, ByVal layerName As String, ByVal lineColor As Color,
    ByVal lineWidth As Single, ByVal dsE As DashStyleEnum, ByVal cmpType As CompoundLineEnum)
        Dim cp As CadPanel = dict.CadPanel
        lOwner = dict
        lName = layerName
        lCadPanel = cp
        lLineJoin = Drawing2D.LineJoin.Round
        lEndCaps = LineCap.Flat
        lDashCap = Drawing2D.DashCap.Round
        lWidth = lineWidth
        lDashStyle = dsE
        lCompoundType = cmpType
        UpdateCompoundLineArray(CompoundType, lCompoundArray, lLineCount)
        UpdateDashPatternArray(lDashStyle, lWidth, lDashScale, lDashPatternArray)
        lColor = lineColor
        lBackBrush = New SolidBrush(Drawing.Color.Black)
        lBackBrushAlternate = New SolidBrush(Drawing.Color.Black)
        MacroSetColors(cp, lineColor, lBackBrush.Color, lColorAlternate, lBackBrushAlternate.Color, ColorMacroEnum.Auto)
    End Sub

    ''' <summary>
    ''' Returns the layer's own brush, not a copy; MatchTo disposes it when copying another layer,
    ''' so a reference kept across that call points at a disposed brush.
    ''' </summary>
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

    ''' <summary>
    ''' There is no equality check here, unlike Color, so Changed is raised on every assignment,
    ''' even when the color is unchanged.
    ''' </summary>
    Public Property BackColor As Color Implements ILayer.BackColor
        Get
            Return lBackBrush.Color
        End Get
        Set(ByVal value As Color)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            lBackBrush.Color = value
            OnChanged(New ObjectChangedEventArgs(Me, "BackColor"))
        End Set
    End Property

    Public Property BackColorAlternate As Color Implements ILayer.BackColorAlternate
        Get
            Return lBackBrushAlternate.Color
        End Get
        Set(ByVal value As Color)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            lBackBrushAlternate.Color = value
            OnChanged(New ObjectChangedEventArgs(Me, "BackColorAlternate"))
        End Set
    End Property

    Public ReadOnly Property CadPanel As CadPanel Implements ILayer.CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    ''' <summary>
    ''' The getter returns a fresh snapshot. The setter goes through the four color setters, so it
    ''' needs the layer open and raises up to four Changed events; the two back colors always raise
    ''' one.
    ''' </summary>
    Public Property ColorSet As ColorSet
        Get
            Dim cs As New ColorSet(Color, BackColor, ColorAlternate, BackColorAlternate)
            Return cs
        End Get
        Set(ByVal value As ColorSet)
            Color = value.ForeColor
            BackColor = value.BackColor
            ColorAlternate = value.ForeColorAlternate
            BackColorAlternate = value.BackColorAlternate
        End Set
    End Property

    Public Property IOIndex As Integer Implements IReference.IOIndex
        Get
            Return lIOIndex
        End Get
        Private Set(ByVal value As Integer)
            lIOIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Freezing deselects every entity whose Layer is this instance, through FilterOnLayer, before
    ''' Changed is raised; unfreezing leaves the selection alone. Assigning the current value
    ''' returns without an event.
    ''' </summary>
    Public Property IsFrozen As Boolean Implements ILayer.IsFrozen
        Get
            Return lIsFrozen
        End Get
        Set(ByVal value As Boolean)
            If Not lIsOpen Then
                Throw New Exception("Layer not open for changes.")
            End If
            If value = lIsFrozen Then Return
            lIsFrozen = value
            If lIsFrozen Then
                Me.CadPanel.DeselectEntities(New EntityFilter(AddressOf FilterOnLayer), True)
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "IsFrozen"))
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag and raises Changed; unlike IsFrozen and IsOff, locking does not touch
    ''' the selection.
    ''' </summary>
    Public Property IsLocked As Boolean
        Get
            Return lIsLocked
        End Get
        Set(ByVal value As Boolean)
            If Not lIsOpen Then
                Throw New Exception("Layer not open for changes.")
            End If
            If value = lIsLocked Then Return
            lIsLocked = value
            OnChanged(New ObjectChangedEventArgs(Me, "IsLocked"))
        End Set
    End Property

    ''' <summary>
    ''' No equality check, so Changed fires on every assignment, even when the value is the same.
    ''' </summary>
    Public Property IsNoPlot As Boolean
        Get
            Return lIsNoPlot
        End Get
        Set(ByVal value As Boolean)
            If Not lIsOpen Then
                Throw New Exception("Layer not open for changes.")
            End If
            lIsNoPlot = value
            OnChanged(New ObjectChangedEventArgs(Me, "IsNoPlot"))
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as IsFrozen: turning the layer off deselects its entities first, and a repeated
    ''' value raises no event.
    ''' </summary>
    Public Property IsOff As Boolean Implements ILayer.IsOff
        Get
            Return lIsOff
        End Get
        Set(ByVal value As Boolean)
            If Not lIsOpen Then
                Throw New Exception("Layer not open for changes.")
            End If
            If value = lIsOff Then Return
            lIsOff = value
            If lIsOff Then
                Me.CadPanel.DeselectEntities(New EntityFilter(AddressOf FilterOnLayer), True)
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "IsOff"))
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean Implements IReference.IsOpen
        Get
            Return lIsOpen
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean Implements IReference.IsValid
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The trimmed value is stored before NameValidating is raised, so handlers reading Name see
    ''' the candidate. If a handler sets Cancel, the old name is restored from OldValue and
    ''' NameNotValidated is raised; otherwise NameValidated and then Changed follow. Example:
    ''' assigning "  Walls " stores "Walls" before validation.
    ''' </summary>
    Public Property Name As String Implements IReference.Name
        Get
            Return lName
        End Get
        Set(ByVal value As String)
            If Not lIsOpen Then
                Throw New Exception("Layer not open for changes.")
            End If
            value = value.Trim()
            Dim args As New ValidatingEventArgs(lName, value)
            lName = value
            OnNameValidating(args)
            If args.Cancel Then
                lName = CStr(args.OldValue)
                OnNameNotValidated(args)
            Else
                OnNameValidated(args)
                OnChanged(New ObjectChangedEventArgs(Me, "Name"))
            End If
        End Set
    End Property

    Public ReadOnly Property Owner As IReferenceDictionary Implements IReference.Owner
        Get
            Return lOwner
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other setters, this one works on a closed layer and raises no event.
    ''' </summary>
    Public Property OwnerSave As Boolean Implements IReference.OwnerSave
        Get
            Return lOwnerSave
        End Get
        Set(ByVal value As Boolean)
            lOwnerSave = value
        End Set
    End Property

    ''' <summary>
    ''' When the color is already set, the equality check skips both the store and the Changed
    ''' event. A new line color does not recompute BackColor or the alternates; MacroSetColors
    ''' derives those.
    ''' </summary>
    Public Property Color As Color Implements ILayer.Color
        Get
            Return lColor
        End Get
        Set(ByVal value As Color)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lColor Then Return
            lColor = value
            OnChanged(New ObjectChangedEventArgs(Me, "Color"))
        End Set
    End Property

    Public Property ColorAlternate As Color Implements ILayer.ColorAlternate
        Get
            Return lColorAlternate
        End Get
        Set(ByVal value As Color)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lColorAlternate Then Return
            lColorAlternate = value
            OnChanged(New ObjectChangedEventArgs(Me, "ColorAlternate"))
        End Set
    End Property

    ''' <summary>
    ''' Reachable only through ILayer, which is how GetPen and GetPenSparse read it, since they take
    ''' an ILayer.
    ''' </summary>
    Private ReadOnly Property CompoundArray As Single() Implements ILayer.CompoundArray
        Get
            Return lCompoundArray
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds lCompoundArray and lLineCount before raising Changed, so handlers and the next
    ''' GetPen see a matching band array and width multiplier.
    ''' </summary>
    Public Property CompoundType As CompoundLineEnum Implements ILayer.CompoundType
        Get
            Return lCompoundType
        End Get
        Set(ByVal value As CompoundLineEnum)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lCompoundType Then Return
            lCompoundType = value
            UpdateCompoundLineArray(CompoundType, lCompoundArray, lLineCount)
            OnChanged(New ObjectChangedEventArgs(Me, "CompoundType"))
        End Set
    End Property

    Public Property DashCap As DashCap Implements ILayer.DashCap
        Get
            Return lDashCap
        End Get
        Set(ByVal value As DashCap)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lDashCap Then Return
            lDashCap = value
            OnChanged(New ObjectChangedEventArgs(Me, "DashCap"))
        End Set
    End Property

    Private ReadOnly Property DashPatternArray As Single() Implements ILayer.DashPatternArray
        Get
            Return lDashPatternArray
        End Get
    End Property

    ''' <summary>
    ''' Zero or negative values throw after the open check. The pattern is rebuilt so the next pen
    ''' picks up the scale; example: ShortDash at width 0.005 with scale 2 gives {4×2×2, 2×2×2} =
    ''' {16, 8}.
    ''' </summary>
    Public Property DashScale As Single Implements ILayer.DashScale
        Get
            Return lDashScale
        End Get
        Set(ByVal value As Single)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value <= 0.0F Then
                Throw New Exception("Value must be greater than zero.")
            End If
            If value = lDashScale Then Return
            lDashScale = value
            UpdateDashPatternArray(lDashStyle, lWidth, lDashScale, lDashPatternArray)
            OnChanged(New ObjectChangedEventArgs(Me, "DashScale"))
        End Set
    End Property

    ''' <summary>
    ''' Switching to Continuous keeps the old pattern array; GetPen ignores it in that case because
    ''' it tests DashStyle first.
    ''' </summary>
    Public Property DashStyle As DashStyleEnum Implements ILayer.DashStyle
        Get
            Return lDashStyle
        End Get
        Set(ByVal value As DashStyleEnum)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lDashStyle Then Return
            lDashStyle = value
            UpdateDashPatternArray(lDashStyle, lWidth, lDashScale, lDashPatternArray)
            OnChanged(New ObjectChangedEventArgs(Me, "DashStyle"))
        End Set
    End Property

    Public Property EndCaps As LineCap Implements ILayer.EndCaps
        Get
            Return lEndCaps
        End Get
        Set(ByVal value As LineCap)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lEndCaps Then Return
            lEndCaps = value
            OnChanged(New ObjectChangedEventArgs(Me, "EndCaps"))
        End Set
    End Property

    Public ReadOnly Property LineCount As Integer Implements ILayer.LineCount
        Get
            Return lLineCount
        End Get
    End Property

    Public Property LineJoin As LineJoin Implements ILayer.LineJoin
        Get
            Return lLineJoin
        End Get
        Set(ByVal value As LineJoin)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            If value = lLineJoin Then Return
            lLineJoin = value
            OnChanged(New ObjectChangedEventArgs(Me, "LineJoin"))
        End Set
    End Property

    ''' <summary>
    ''' Lazily creates one 2-pixel pen per display mode and returns the same instance on every call,
    ''' so disposing or changing it affects every caller and every layer.
    ''' </summary>
    Public Shared ReadOnly Property SelectedPen(ByVal alt As Boolean) As Pen
        Get
            If alt Then
                If lSelectedPenAlt Is Nothing Then
                    lSelectedPenAlt = New Pen(selectedColorAlt, 2.0F)
                End If
                Return lSelectedPenAlt
            End If
            If lSelectedPen Is Nothing Then
                lSelectedPen = New Pen(selectedColor, 2.0F)
            End If
            Return lSelectedPen
        End Get
    End Property

    ''' <summary>
    ''' Same caching scheme as SelectedPen, using the temporary-selection colors.
    ''' </summary>
    Public Shared ReadOnly Property SelectedTempPen(ByVal alt As Boolean) As Pen
        Get
            If alt Then
                If lSelectedTempPenAlt Is Nothing Then
                    lSelectedTempPenAlt = New Pen(selectedTempColorAlt, 2.0F)
                End If
                Return lSelectedTempPenAlt
            End If
            If lSelectedTempPen Is Nothing Then
                lSelectedTempPen = New Pen(selectedTempColor, 2.0F)
            End If
            Return lSelectedTempPen
        End Get
    End Property

    ''' <summary>
    ''' A value whose scaled width (value times LineWidthUnitsScale) is above 0.2 is dropped
    ''' silently, with no exception and no event. Example: with a scale of 10, 0.03 gives 0.3 and is
    ''' ignored, while 0.015 gives 0.15 and is stored. The dash pattern is divided by the width, so
    ''' it is rebuilt here to keep absolute dash lengths unchanged.
    ''' </summary>
    Public Property Width As Single Implements ILayer.Width
        Get
            Return lWidth
        End Get
        Set(ByVal value As Single)
            If Not lIsOpen Then
                Throw New Exception("Item not open for changes.")
            End If
            Dim dict As LayerDictionary = CType(lOwner, LayerDictionary)
            If value * dict.LineWidthUnitsScale > 0.2 Then Return
            If value = lWidth Then Return
            lWidth = value
            UpdateDashPatternArray(lDashStyle, lWidth, lDashScale, lDashPatternArray)
            OnChanged(New ObjectChangedEventArgs(Me, "Width"))
        End Set
    End Property

    ''' <summary>
    ''' The copy is created in the panel's LayerDictionary and gets everything MatchTo copies. Its
    ''' name stays empty, and it ends up closed because MatchTo opens a closed target only for the
    ''' duration of the copy.
    ''' </summary>
    Public Function Clone() As IReference Implements IReference.Clone
        Dim la As New Layer(Me.CadPanel.LayerDictionary)
        la.MatchTo(Me)
        Return la
    End Function

    ''' <summary>
    ''' Closing an already closed layer returns without raising Closed; Open below likewise raises
    ''' Opened only on an actual change.
    ''' </summary>
    Public Sub Close() Implements IReference.Close
        If Not lIsOpen Then Return
        lIsOpen = False
        Dim e As New ObjectChangedEventArgs(Me)
        OnClosed(e)
    End Sub

    Public Sub Open() Implements IReference.Open
        If lIsOpen Then Return
        lIsOpen = True
        OnOpened(New EventArgs())
    End Sub

    ''' <summary>
    ''' Orders by Name with String.CompareTo, which compares using the current culture.
    ''' </summary>
    Public Function CompareTo(ByVal other As Layer) As Integer Implements System.IComparable(Of Layer).CompareTo
        Return Name.CompareTo(other.Name)
    End Function

    ''' <summary>
    ''' An object that is not a Layer compares as equal (0) instead of throwing.
    ''' </summary>
    Public Function CompareTo1(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If GetType(Layer).IsAssignableFrom(obj.GetType()) Then
            Return Name.CompareTo(CType(obj, Layer).Name)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Predicate handed to DeselectEntities. It matches by reference, so an entity on a clone of
    ''' this layer does not match.
    ''' </summary>
    Public Function FilterOnLayer(ByVal e As IeEntity) As Boolean
        Return e.Layer Is Me
    End Function

    ''' <summary>
    ''' Builds a descriptive name from the closest named hue and luminescence of the line color,
    ''' then the raw width, and then the dash and compound styles only when they differ from the
    ''' defaults. Gray hues collapse to White, Black or Gray. Example: a Gray/Lightest color on a
    ''' continuous, single layer of width 0.005 gives "White 0.005". The width is formatted with the
    ''' current culture.
    ''' </summary>
    Public Shared Function GetAutoName(ByVal la As Layer) As String
        Dim hue As HueEnum
        Dim lum As LuminescenceEnum
        Color1.GetClosestColorScheme(la.Color, hue, lum)
        Dim s As String
        If hue = HueEnum.Gray Then
            If lum = LuminescenceEnum.Lightest Then
                s = "White"
            ElseIf lum = LuminescenceEnum.Darkest Then
                s = "Black"
            Else
                s = "Gray"
            End If
        Else
            s = lum.ToString
            s = s & " " & hue.ToString
        End If
        s = s & " " & la.lWidth.ToString()
        If la.DashStyle <> DashStyleEnum.Continuous Then
            s = s & " " & la.DashStyle.ToString
        End If
        If la.CompoundType <> CompoundLineEnum.Single Then
            s = s & " " & la.CompoundType.ToString
        End If
        Return s
    End Function

    ''' <summary>
    ''' Rewrites only the colors the chosen macro targets and leaves the other ByRef arguments as
    ''' passed; it never touches a layer itself. cp is read only by Auto, OpaquePrimary and
    ''' OpaqueAlt, which use it to pick the panel color that translucent colors are blended against.
    ''' </summary>
    Public Shared Sub MacroSetColors(ByVal cp As CadPanel, ByRef lineColor As Color, ByRef backColor As Color,
    ByRef lineColorAlternate As Color, ByRef backColorAlternate As Color, ByVal macroType As ColorMacroEnum)
        Select Case macroType
            Case ColorMacroEnum.AssignAltToPrimary
                backColor = backColorAlternate
                lineColor = lineColorAlternate

            Case ColorMacroEnum.AssignPrimaryToAlt
                backColorAlternate = backColor
                lineColorAlternate = lineColor

            Case ColorMacroEnum.Auto
                ' The primary fill is the line color at alpha 80. Each alternate color starts from
                ' the inverted luminescence of its primary, passes through ShiftLuminescence with
                ' -20 and -1, and is then made grayscale.
                backColor = Drawing.Color.FromArgb(80, lineColor)
                lineColorAlternate = Color1.Grayscale(Color1.ShiftLuminescence(Color1.InvertLuminescence(lineColor), -20, -1))
                backColorAlternate = Color1.Grayscale(Color1.ShiftLuminescence(Color1.InvertLuminescence(backColor), -20, -1))
                Dim autoBack As Color
                ' In alternate display the panel's BackColor is the blend background, otherwise
                ' its ForeColor; this is the same choice OpaqueAlt makes and the reverse of
                ' OpaquePrimary's.
                If cp.DisplayAlternateColors Then
                    autoBack = cp.BackColor
                Else
                    autoBack = cp.ForeColor
                End If
                lineColorAlternate = Color1.RemoveTransparency(lineColorAlternate, autoBack)
                backColorAlternate = Color1.RemoveTransparency(backColorAlternate, autoBack)

            ' Identical to Auto except that the final blend against the panel color is skipped, so
            ' the alternates keep the alpha of their sources; for example, the alternate fill
            ' keeps alpha 80.
            Case ColorMacroEnum.AutoWithTransparency
                backColor = Drawing.Color.FromArgb(80, lineColor)
                lineColorAlternate = Color1.Grayscale(Color1.ShiftLuminescence(Color1.InvertLuminescence(lineColor), -20, -1))
                backColorAlternate = Color1.Grayscale(Color1.ShiftLuminescence(Color1.InvertLuminescence(backColor), -20, -1))

            Case ColorMacroEnum.GrayscaleAlt
                backColorAlternate = Color1.Grayscale(backColorAlternate)
                lineColorAlternate = Color1.Grayscale(lineColorAlternate)

            Case ColorMacroEnum.GrayscalePrimary
                backColor = Color1.Grayscale(backColor)
                lineColor = Color1.Grayscale(lineColor)

            Case ColorMacroEnum.OpaqueAlt
                Dim altBack As Color
                If cp.DisplayAlternateColors Then
                    altBack = cp.BackColor
                Else
                    altBack = cp.ForeColor
                End If
                backColorAlternate = Color1.RemoveTransparency(backColorAlternate, altBack)
                lineColorAlternate = Color1.RemoveTransparency(lineColorAlternate, altBack)

            ' OpaquePrimary picks the panel ForeColor in alternate display and BackColor
            ' otherwise, the reverse of the choice made for the alternate colors.
            Case ColorMacroEnum.OpaquePrimary
                Dim primaryBack As Color
                If cp.DisplayAlternateColors Then
                    primaryBack = cp.ForeColor
                Else
                    primaryBack = cp.BackColor
                End If
                backColor = Color1.RemoveTransparency(backColor, primaryBack)
                lineColor = Color1.RemoveTransparency(lineColor, primaryBack)

            Case ColorMacroEnum.Uniform
                backColor = lineColor
                lineColorAlternate = lineColor
                backColorAlternate = lineColor
        End Select
    End Sub

    ''' <summary>
    ''' Copies appearance and flag state from another layer; source must be a Layer or the cast
    ''' throws. Name, owner, IOIndex and the open state are not copied. A closed target is opened
    ''' for the copy and closed again, so Opened and Closed fire, but no Changed event does, because
    ''' fields are written directly.
    ''' </summary>
    Public Sub MatchTo(ByVal source As IReference) Implements IReference.MatchTo
        Dim wasOpen As Boolean
        Dim src As Layer = CType(source, Layer)
        wasOpen = lIsOpen
        If Not wasOpen Then Open()
        ' The old brushes are disposed only after clones of the source's brushes are in place; any
        ' reference obtained earlier from BackBrush or BackBrushAlternate becomes unusable.
        Dim oldBack As SolidBrush = lBackBrush
        Dim oldBackAlt As SolidBrush = lBackBrushAlternate
        lBackBrush = CType(src.lBackBrush.Clone, SolidBrush)
        lCadPanel = src.lCadPanel
        lBackBrushAlternate = CType(src.lBackBrushAlternate.Clone, SolidBrush)
        If oldBack IsNot Nothing Then oldBack.Dispose()
        If oldBackAlt IsNot Nothing Then oldBackAlt.Dispose()
        lIsFrozen = src.lIsFrozen
        lIsOff = src.lIsOff
        lIsLocked = src.lIsLocked
        lColor = src.lColor
        lColorAlternate = src.lColorAlternate
        lCompoundType = src.lCompoundType
        lDashCap = src.lDashCap
        lDashScale = src.lDashScale
        lDashStyle = src.lDashStyle
        lEndCaps = src.lEndCaps
        lLineCount = src.lLineCount
        lLineJoin = src.lLineJoin
        lWidth = src.lWidth
        ' Arrays are cloned so the two layers never share a mutable array; for the default
        ' compound type or dash style, Nothing is stored instead.
        If src.lCompoundType = CompoundLineEnum.Single Then
            lCompoundArray = Nothing
        Else
            lCompoundArray = CType(src.lCompoundArray.Clone, Single())
        End If
        If src.lDashStyle = DashStyleEnum.Continuous Then
            lDashPatternArray = Nothing
        Else
            lDashPatternArray = CType(src.lDashPatternArray.Clone, Single())
        End If
        lOwnerSave = src.lOwnerSave
        If Not wasOpen Then Close()
    End Sub

    Public Overrides Function ToString() As String
        Return lName
    End Function

    ''' <summary>
    ''' Writes the flags directly rather than through the setters, so no Changed event and no
    ''' deselection occur. The dictionary and the layer are opened only if they were closed, and
    ''' each is closed again afterwards. show clears both Off and Frozen. The layer becomes current
    ''' whenever makeCurrent is True, even if it stays locked or hidden because unlock or show was
    ''' False.
    ''' </summary>
    Public Shared Sub ShowUnlockMakeCurrent(ByVal la As Layer, Optional ByVal show As Boolean = True,
    Optional ByVal unlock As Boolean = True, Optional ByVal makeCurrent As Boolean = True)
        If la.IsLocked OrElse la.IsOff OrElse la.IsFrozen Then
            Dim dictWasOpen As Boolean = la.CadPanel.LayerDictionary.IsOpen
            Dim layerWasOpen As Boolean = la.IsOpen
            If Not dictWasOpen Then la.CadPanel.LayerDictionary.Open()
            If Not layerWasOpen Then la.Open()
            If unlock Then
                la.lIsLocked = False
            End If
            If show Then
                la.lIsOff = False
                la.lIsFrozen = False
            End If
            If Not layerWasOpen Then la.Close()
            If Not dictWasOpen Then la.CadPanel.LayerDictionary.Close()
        End If
        If makeCurrent AndAlso la.CadPanel.CurrentLayer IsNot la Then
            la.CadPanel.CurrentLayer = la
        End If
    End Sub

    ''' <summary>
    ''' Returns a new pen that the caller owns and disposes. When the Highlight bit is set, the
    ''' color comes from the shared highlight table; otherwise it is the layer's primary or
    ''' alternate line color, and the alternate is chosen only when args is given and asks for it.
    ''' </summary>
    Public Overloads Shared Function GetPen(ByVal la As ILayer, ByVal penType As PenTypeEnum,
    ByVal args As DrawArgs) As Pen

        Dim widthScale As Double
        Dim transformToVector As Boolean
        Dim lips As LayerDictionary

        Dim ret As New Pen(Brushes.Black)
        ret.StartCap = la.EndCaps
        ret.EndCap = la.EndCaps
        ret.LineJoin = la.LineJoin
        ret.DashCap = la.DashCap

        ' Xor strips the Highlight bit, so Highlight Or Selected lands in the Selected case;
        ' Highlight alone matches no case and the pen stays black.
        If Not ((penType And PenTypeEnum.Highlight) = 0) Then
            Select Case penType Xor PenTypeEnum.Highlight
                Case PenTypeEnum.Selected
                    If args.UseAlternateColors Then
                        ret.Color = selectedColorAlt
                    Else
                        ret.Color = selectedColor
                    End If

                Case PenTypeEnum.SelectedPreview
                    If args.UseAlternateColors Then
                        ret.Color = selectedPreviewColorAlt
                    Else
                        ret.Color = selectedPreviewColor
                    End If

                Case PenTypeEnum.SelectedTemp
                    If args.UseAlternateColors Then
                        ret.Color = selectedTempColorAlt
                    Else
                        ret.Color = selectedTempColor
                    End If

                Case PenTypeEnum.Snap
                    If args.UseAlternateColors Then
                        ret.Color = snapColorAlt
                    Else
                        ret.Color = snapColor
                    End If

            End Select
        Else
            If Not (args Is Nothing) AndAlso args.UseAlternateColors Then
                ret.Color = la.ColorAlternate
            Else
                ret.Color = la.Color
            End If
        End If

        'Set pen width.
        widthScale = 1.0
        ' Without args the width multiplier stays 1 and no vector printing is assumed;
        ' transformToVector is True only when printing into a vector graphics context.
        If Not (args Is Nothing) Then
            widthScale = args.TransformPCSPenWidth.ToPCS(args.EntityList.AnnotationScale)
            transformToVector = ((args.Context And DrawContextEnum.Print) > 0 _
            AndAlso (args.GraphicsContext And GraphicsContextEnum.Vector) > 0)
        End If
        lips = la.CadPanel.LayerDictionary
        Dim wd As Double
        ' ThinLines forces width 0, which GDI+ draws as one pixel at any scale. Otherwise the
        ' width is band count × layer width × units scale × draw scale; example: Double (3), width
        ' 0.005, units scale 100 and draw scale 2 give 3 × 0.005 × 100 × 2 = 3.
        If la.CadPanel.ThinLines Then
            wd = 0.0
            widthScale = 1.0
        Else
            wd = la.LineCount * la.Width * lips.LineWidthUnitsScale * widthScale
        End If

        ' Highlights get 3 added to the computed width, so with ThinLines a highlight pen is 3
        ' wide.
        If Not ((penType And PenTypeEnum.Highlight) = 0) Then wd += 3.0

        ret.Width = CSng(wd)

        ' penType And 1 tests the Highlight bit, so every highlight pen draws solid whatever the
        ' layer's dash style.
        If la.DashStyle = DashStyleEnum.Continuous OrElse (penType And 1) > 0 Then
            ret.DashStyle = Drawing2D.DashStyle.Solid

        Else
            'special treatment to prevent dashes from disappearing at small
            'pen widths.
            If transformToVector OrElse ret.Width >= 1 OrElse
      ret.Width = 0 Then
                'Use the precalculated dash pattern unscaled when going to the
                'vector transformed printer or when the pen is at least 1 pixel
                'wide.
                ret.DashPattern() = la.DashPatternArray

            ElseIf la.DashStyle = DashStyleEnum.Dot Then
                'use the static array unscaled.
                ret.DashPattern = la.DashPatternArray

            Else
                'need to scale to lines so they are visible at low widths on
                'external printer. Otherwise they may become all space.
                Dim fa() As Single = CType(la.DashPatternArray.Clone, Single())
                ' The scaling runs on a copy, which leaves the layer's stored pattern unchanged;
                ' example: pattern {8, 4} on a pen 0.5 wide becomes {4, 2}.
                For i As Integer = 0 To fa.Length - 1
                    fa(i) = CSng(fa(i) * ret.Width)
                Next
                ret.DashPattern = fa
            End If
            ' All three dashed branches end here, each having assigned the layer's pattern or a
            ' scaled copy of it.
            ret.DashStyle = Drawing2D.DashStyle.Custom
        End If

        ' Compound bands apply only to plain pens; highlight pens stay a single solid band across
        ' their full width.
        If penType = PenTypeEnum.Default AndAlso la.LineCount > 1 Then
            ret.CompoundArray = la.CompoundArray
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Variant that needs no DrawArgs. It returns a fixed 1-pixel pen and a new fill brush in the
    ''' chosen color set, both through ByRef and both owned by the caller. Highlight colors,
    ''' ThinLines and width scaling are not applied.
    ''' </summary>
    Public Shared Sub GetPenSparse(ByVal la As ILayer, ByVal useAlternate As Boolean,
    ByRef retPen As Pen, ByRef retBrush As SolidBrush)
        retPen = New Pen(Brushes.Black)
        retPen.StartCap = la.EndCaps
        retPen.EndCap = la.EndCaps
        retPen.LineJoin = la.LineJoin
        retPen.DashCap = la.DashCap
        If useAlternate Then
            retPen.Color = la.ColorAlternate
            retBrush = New SolidBrush(la.BackColorAlternate)
        Else
            retPen.Color = la.Color
            retBrush = New SolidBrush(la.BackColor)
        End If
        retPen.Width = 1.0F
        If la.DashStyle = DashStyleEnum.Continuous Then
            retPen.DashStyle = Drawing2D.DashStyle.Solid
        Else
            If retPen.Width >= 1 OrElse retPen.Width = 0 Then
                retPen.DashPattern = la.DashPatternArray
            Else
                Dim fa() As Single = CType(la.DashPatternArray.Clone, Single())
                For i As Integer = 0 To fa.Length - 1
                    fa(i) = fa(i) * retPen.Width
                Next
                retPen.DashPattern = fa
            End If
            retPen.DashStyle = Drawing2D.DashStyle.Custom
        End If
        If la.LineCount > 1 Then
            retPen.CompoundArray = la.CompoundArray
        End If
    End Sub

    ''' <summary>
    ''' Highlight types return a new translucent brush from the shared table, and any other type
    ''' combined with Highlight throws, including Highlight alone. Plain types return a clone of the
    ''' layer's fill brush, so disposing the result leaves the layer's brush intact.
    ''' </summary>
    Public Overloads Shared Function GetBrush(ByVal la As ILayer,
    ByVal penType As PenTypeEnum, ByVal args As DrawArgs) As SolidBrush

        If Not ((penType And PenTypeEnum.Highlight) = 0) Then
            Select Case penType Xor PenTypeEnum.Highlight
                Case PenTypeEnum.Selected
                    If args.UseAlternateColors Then
                        Return New Drawing.SolidBrush(selectedBackColorAlt)
                    Else
                        Return New Drawing.SolidBrush(selectedBackColor)
                    End If

                Case PenTypeEnum.SelectedPreview
                    If args.UseAlternateColors Then
                        Return New Drawing.SolidBrush(selectedPreviewBackColorAlt)
                    Else
                        Return New Drawing.SolidBrush(selectedPreviewBackColor)
                    End If

                Case PenTypeEnum.SelectedTemp
                    If args.UseAlternateColors Then
                        Return New Drawing.SolidBrush(selectedTempBackColorAlt)
                    Else
                        Return New Drawing.SolidBrush(selectedTempBackColor)
                    End If

                Case PenTypeEnum.Snap
                    If args.UseAlternateColors Then
                        Return New Drawing.SolidBrush(snapBackColorAlt)
                    Else
                        Return New Drawing.SolidBrush(snapBackColor)
                    End If

                Case Else
                    Throw New Exception("invalid penType '" + penType.ToString + "'")
            End Select
        End If

        If Not (args Is Nothing) AndAlso args.UseAlternateColors Then
            Return CType(la.BackBrushAlternate.Clone, SolidBrush)
        Else
            Return CType(la.BackBrush.Clone, SolidBrush)
        End If

    End Function

    ''' <summary>
    ''' Changes a pen's width while keeping the absolute length of a custom dash pattern, since GDI+
    ''' measures dashes in multiples of the width. Widths below 1 count as 1 for the ratio. Example:
    ''' width 2 with pattern {8, 4} set to 4 gives scl 2 and pattern {4, 2}, both 16 units long.
    ''' Going from 0.5 to 0.8 leaves the pattern unchanged because both widths count as 1.
    ''' </summary>
    Public Shared Sub SetPenWidth(ByVal pn As Pen, ByVal newWidth As Single)
        If pn.DashStyle <> Drawing2D.DashStyle.Custom Then
            pn.Width = newWidth
        Else

            Dim lw As Single
            Dim nw As Single
            If newWidth < 1 Then
                nw = 1.0!
            Else
                nw = newWidth
            End If

            If pn.Width < 1 Then
                lw = 1.0!
            Else
                lw = pn.Width
            End If

            Dim scl As Single = nw / lw
            Dim fa() As Single = CType(pn.DashPattern.Clone, Single())

            If scl <> 1 Then
                For i As Integer = 0 To fa.Length - 1
                    fa(i) /= scl
                Next
            End If
            pn.DashPattern = fa
            pn.Width = newWidth

        End If
    End Sub

    ''' <summary>
    ''' A GDI+ compound array lists the start and end fractions of each solid band across the pen
    ''' width. Double {0, 1/3, 2/3, 1} draws two bands with a gap between them, so numLines is 3
    ''' band-or-gap slots; Triple fills 5 slots with 3 bands and Quadruple fills 7 with 4. Single
    ''' and unlisted values yield Nothing and 1.
    ''' </summary>
    Friend Shared Sub UpdateCompoundLineArray(ByVal cmpTp As CompoundLineEnum, ByRef cmpA() As Single,
    ByRef numLines As Integer)
        Dim ca() As Single = Nothing
        Select Case cmpTp
            Case CompoundLineEnum.Double
                ca = New Single() {0.0F, 0.33333F, 0.66667F, 1.0F}
                numLines = 3
            Case CompoundLineEnum.Triple
                ca = New Single() {0.0F, 0.2F, 0.4F, 0.6F, 0.8F, 1.0F}
                numLines = 5
            Case CompoundLineEnum.Quadruple
                ca = New Single() {0.0F, 0.143F, 0.286F, 0.429F, 0.571F, 0.714F, 0.857F, 1.0F}
                numLines = 7
            Case Else
                numLines = 1
                ca = Nothing
        End Select
        cmpA = ca
    End Sub

    ''' <summary>
    ''' Each base pattern is multiplied by dashScl × 0.01 / lineWidth. GDI+ then multiplies the
    ''' entries by the pen width, which is proportional to lineWidth, so absolute dash lengths do
    ''' not depend on the width. Example: MediumDash {8, 4} at width 0.005 and scale 1 has factor 2
    ''' and gives {16, 8}; at width 0.01 it gives {8, 4}. Continuous leaves dpA untouched.
    ''' </summary>
    Friend Shared Sub UpdateDashPatternArray(ByVal ds As DashStyleEnum, ByVal lineWidth As Double,
    ByVal dashScl As Double, ByRef dpA() As Single)
        If ds <> DashStyleEnum.Continuous Then
            Dim pattern() As Single
            Dim widthFactor As Single = CSng(0.01F / lineWidth)
            Select Case ds
                Case DashStyleEnum.Dot
                    pattern = New Single() {1.0F, 1.0F}
                Case DashStyleEnum.DashDot
                    pattern = New Single() {4.0F, 1.0F, 1.0F, 1.0F}
                Case DashStyleEnum.DashDoubleDot
                    pattern = New Single() {4.0F, 2.0F, 1.0F, 2.0F, 1.0F, 2.0F}
                Case DashStyleEnum.ShortDash
                    pattern = New Single() {4.0F, 2.0F}
                Case DashStyleEnum.MediumDash
                    pattern = New Single() {8.0F, 4.0F}
                Case DashStyleEnum.LongDash
                    pattern = New Single() {16.0F, 8.0F}
                Case DashStyleEnum.LongDashDot
                    pattern = New Single() {8.0F, 2.0F, 1.0F, 2.0F}
                Case DashStyleEnum.LongDashShortDash
                    pattern = New Single() {16.0F, 4.0F, 8.0F, 4.0F}
                Case Else
                    pattern = New Single() {1.0F}
            End Select
            For i As Integer = 0 To pattern.Length - 1
                pattern(i) = CSng(pattern(i) * (dashScl * widthFactor))
            Next
            dpA = pattern
        End If
    End Sub

    ''' <summary>
    ''' Public, unlike the other raisers, so code outside the class can raise Changed for this
    ''' layer.
    ''' </summary>
    Public Sub OnChanged(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    Protected Sub OnOpened(ByVal e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub

    Protected Sub OnClosed(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    Protected Sub OnNameValidated(ByVal e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    Protected Sub OnNameValidating(ByVal e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    Protected Sub OnNameNotValidated(ByVal e As ValidatingEventArgs)
        RaiseEvent NameNotValidated(Me, e)
    End Sub

    ''' <summary>
    ''' Builds three DashDot layers at widths 0.001, 0.005 and 0.01, then one layout for each
    ''' annotation scale from 10 to 500. Each layout shows a horizontal line with a name label for
    ''' every test layer, so dash rendering can be compared across widths and scales.
    ''' </summary>
    Public Overloads Shared Sub RunLayerTest(ByVal cp As CadPanel)

        Dim la As Layer

        Dim lla As New MainClassLibrary.List(Of Layer)()
        ' The dictionary stays open while the loop adds layers and is closed once they are all in.
        cp.LayerDictionary.Open()

        For Each dsE As DashStyleEnum In {DashStyleEnum.DashDot}
            For Each lw As Double In {0.001, LineWidthTyp, 0.01}
                la = CType(cp.LayerDictionary.GetNewItem, Layer)
                la.Open()
                ' Produces names such as "la 0.005 DashDot", formatted with the current culture.
                la.Name = "la " & lw.ToString & " " & dsE.ToString
                la.Width = CSng(lw)
                la.DashStyle = dsE
                la.Close()
                cp.LayerDictionary.Add(la)
                ' The separate list lets the layout loop draw only the layers made here, not the
                ' whole dictionary.
                lla.Add(la, False)
            Next
        Next

        cp.LayerDictionary.Close()
        Dim lnLen As Double = 6
        Const yStep As Double = 0.5

        Dim lo As Layout
        Dim l As eLine
        Dim t As eText
        Dim lnLenScaled As Double

        cp.LayoutDictionary.Open()

        For Each wd As Double In {10, 20, 50, 100, 200, 500}
            lo = CType(cp.LayoutDictionary.GetNewItem, Layout)
            lo.Open()
            lo.Name = "lo" & wd.ToString
            lo.EntityList.Open()
            lo.EntityList.AnnotationScale = wd
            ' Geometry grows with the annotation scale; example: at scale 10 lines are 60 long and
            ' rows 5 apart.
            lnLenScaled = lnLen * wd
            Dim yPos As Double = 0
            For Each la In lla

                l = New eLine(lo.EntityList)
                l.Open()
                l.Layer = la
                l.Point0(0) = 0D
                l.Point0(1) = yPos
                l.Point1(0) = lnLenScaled
                l.Point1(1) = yPos
                l.Close()
                lo.EntityList.Add(l)

                t = New eText(lo.EntityList)
                t.Open()
                t.TextLocation(0) = lnLenScaled / 2
                t.TextLocation(1) = yPos
                t.Alignment = Alignment.BottomCenter
                t.Text = la.Name
                t.Close()
                lo.EntityList.Add(t)

                yPos += yStep * wd
            Next

            ' Print area example at scale 10: origin (-5, -5), width 10 × 1.5 × 6 = 90, height (3
            ' + 2) × 10 × 0.5 = 25, which covers rows at y 0, 5 and 10.
            lo.PrintArea.Location(0) = -yStep * wd
            lo.PrintArea.Location(1) = -yStep * wd
            lo.PrintArea.Width = wd * 1.5 * lnLen
            lo.PrintArea.Height = (lla.Count + 2) * wd * yStep

            lo.EntityList.Close()
            lo.Close()
            cp.LayoutDictionary.Add(lo)

        Next wd

        cp.LayoutDictionary.Close()

    End Sub

#Region " Class Specific"

    Public Sub ReadClassSpecific(ByVal sr As Rdr, ByVal fileVersion As Version,
    ByVal ioContext As IOContextEnum, ByVal cp As CadPanel, ByRef header As String,
    ByRef errLog As String) Implements IReference.ReadClassSpecific

    End Sub

    Public Sub WriteClassSpecific(ByVal sw As TextWriter,
    ByVal ioContext As IOContextEnum) Implements IReference.WriteClassSpecific

    End Sub

#End Region

End Class
