' Holds a shearwall entity's state: two end points on a level, inputs for gravity, hold-down,
' perforation and height, and the factors and backbone that UpdateStatusLocal fills. Setters check
' ranges and raise OnChanged. Level height events re-run UpdateStatus, while building wall-width
' and annotation-scale events rebuild layout boxes. When the assigned assembly has a fixed length,
' Validating handlers keep Point1 at Point0 plus orientation times that length. Point_Validated
' recomputes orientation, length, midpoint, display angle and layout boxes after any point edit.
' Setters that read lLevel, such as Height and UseSimplifiedQot, rely on the constructor having
' found an active level.
Imports TormeVex
Imports MainClassLibrary

Partial Public Class eShearwall
    Inherits eEntityComponent
    Implements IeAngle

    Private lAngle As Double
    Private lAngleUI As Double
    Private lAspectRatio As Double
    ''' <summary>
    ''' Wall backbone written by UpdateStatusLocal. The getter returns this same object, so callers
    ''' see later updates.
    ''' </summary>
    Private lBackbone As BackboneCurve = New BackboneCurve
    Private lFactorDh As Double
    Private lFactorQot As Double
    Private lFactorQperf As Double
    ''' <summary>
    ''' Zero until the constructor copies the level's story height.
    ''' </summary>
    Private lHeight As Double = 0.0
    Private lHoldDownStrength As Double
    ''' <summary>
    ''' Defaults of 20 psf area load and 4 ft tributary width feed the gravity load in
    ''' UpdateStatusLocal.
    ''' </summary>
    Private lGravityAreaLoad As Double = 20.0
    Private lGravityLevels As Integer
    Private lGravitylLoad As Double
    Private lGravityTribWidth As Double = 4.0
    Private lGravityUnitLoad As Double
    ''' <summary>
    ''' True while the Validating handlers are attached. UpdateConstrainedLength compares it with
    ''' the new state, so handlers are added or removed only on a change.
    ''' </summary>
    Private isFixedLength As Boolean
    Private lIsRemovedDuringRetrofit As Boolean
    Private lLayoutBox As BoxRotated = New BoxRotated
    Private lLength As Double
    Private lLevel As LevelBase
    Private lMidpoint As Vector2d = New Vector2d
    ''' <summary>
    ''' Starts along +x, so a fixed-length wall placed before its points are validated still has a
    ''' direction.
    ''' </summary>
    Private lOrientation As Vector2d = New Vector2d(1.0, 0.0)
    Private lOverrideHeight As Boolean
    Private lPoint0 As Vector2d = New Vector2d
    Private lPoint1 As Vector2d = New Vector2d
    Private lSheathingAssembly As SheathingAssembly
    Private lSumFullHeight As Double
    Private lSumOpenArea As Double
    Private lTextLayoutBox0 As BoxRotated = New BoxRotated
    Private lTextLayoutBox1 As BoxRotated = New BoxRotated
    Private lUseSimplifiedQot As Boolean

    ''' <summary>
    ''' Property names read and written for this entity, including the Layer and SheathingAssembly
    ''' names that SetCustomTableProperty resolves.
    ''' </summary>
    Friend Shared lIOPropertyNames As String() = {"GravityAreaLoad", "GravityLevels", "GravityTribWidth", "HoldDownStrength", "IsRemovedDuringRetrofit", "Layer", "Height", "OverrideHeight", "SumFullHeight", "SumOpenArea", "Point0", "Point1", "SheathingAssembly", "UseSimplifiedQot"}

    ''' <summary>
    ''' Label types are shared by all walls: name above and status below by default.
    ''' </summary>
    Private Shared lBotLabelType As ShearwallLabelTypeEnum = ShearwallLabelTypeEnum.Status
    Private Shared lTopLabelType As ShearwallLabelTypeEnum = ShearwallLabelTypeEnum.Name

    Public Shared Property BotLabelType As ShearwallLabelTypeEnum
        Get
            Return lBotLabelType
        End Get
        Set(value As ShearwallLabelTypeEnum)
            lBotLabelType = value
        End Set
    End Property

    Public Shared Property TopLabelType As ShearwallLabelTypeEnum
        Get
            Return lTopLabelType
        End Get
        Set(value As ShearwallLabelTypeEnum)
            lTopLabelType = value
        End Set
    End Property

    Public Event HeightChanged As EventHandler

    Public ReadOnly Property Angle As Double
        Get
            Return Me.lAngle
        End Get
    End Property

    <UnitsAttribute("deg")> _
    Public ReadOnly Property AngleUI As Double
        Get
            Return lAngleUI
        End Get
    End Property

    Public ReadOnly Property AspectRatio As Double
        Get
            Return lAspectRatio
        End Get
    End Property

    Public ReadOnly Property Backbone As BackboneCurve
        Get
            Return Me.lBackbone
        End Get
    End Property

    ''' <summary>
    ''' Formats the length from inches as feet-inches, followed by the assembly name or "Assembly
    ''' Unknown". Assignments are ignored.
    ''' </summary>
    Public Overrides Property Description As String
        Get
            If Me.SheathingAssembly Is Nothing Then
                Return Units.GetFormattedString(Me.Length, Units.GetUnits("in"), Units.GetUnits("ft"), "0'-0 0/0""") & ": Assembly Unknown"
            Else
                Return Units.GetFormattedString(Me.Length, Units.GetUnits("in"), Units.GetUnits("ft"), "0'-0 0/0""") & ": " & lSheathingAssembly.Name
            End If
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property FactorDh As Double
        Get
            Return Me.lFactorDh
        End Get
    End Property

    Public ReadOnly Property FactorQot As Double
        Get
            Return Me.lFactorQot
        End Get
    End Property

    Public ReadOnly Property FactorQperf As Double
        Get
            Return Me.lFactorQperf
        End Get
    End Property

    ''' <summary>
    ''' Overall percentile strength reduction of the shearwall.
    ''' </summary>
    Public ReadOnly Property FactorQtotal As Double
        Get
            Return Me.lFactorQot * Me.lFactorQperf
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, False, False, False)> _
    <Units("psf")> _
    Public Property GravityAreaLoad As Double
        Get
            Return Me.lGravityAreaLoad
        End Get
        Set(value As Double)
            ' Negative values throw; zero is accepted. The other gravity and hold-down setters
            ' below follow the same rule.
            If value < 0.0 Then
                Throw New Exception("Value must be greater than or equal to zero.")
            Else
                lGravityAreaLoad = value
                OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
            End If
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, False, False, False)> _
    Public Property GravityLevels As Integer
        Get
            Return Me.lGravityLevels
        End Get
        Set(value As Integer)
            If value < 0 Then
                Throw New Exception("Value must be greater than or equal to zero.")
            Else
                lGravityLevels = value
                OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
            End If
        End Set
    End Property

    <Units("kips")> _
    Public ReadOnly Property GravityLoad As Double
        Get
            Return Me.lGravitylLoad
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, False, False, False)> _
    <Units("ft")> _
    Public Property GravityTribWidth As Double
        Get
            Return Me.lGravityTribWidth
        End Get
        Set(value As Double)
            If value < 0.0 Then
                Throw New Exception("Value must be greater than or equal to zero.")
            Else
                lGravityTribWidth = value
                OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
            End If
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0.0, 216.0, True, False, False)> _
    <Units("in")> _
    Public Property Height As Double
        Get
            Return Me.lHeight
        End Get
        Set(value As Double)
            ' Setting the current value does nothing. Otherwise the value must lie in (0, 216] in.
            ' It counts as an override only if it differs from the story height, so entering the
            ' story height again clears the override.
            If value = Me.lHeight Then
            Else
                If value <= 0 OrElse value > 216 Then
                    Throw New Exception("Value must be greater than zero and less or equal to 216.")
                End If

                lHeight = value

                lOverrideHeight = lHeight <> Me.lLevel.StoryHeight
                RaiseEvent HeightChanged(Me, New EventArgs)

                OnChanged(New ObjectChangedEventArgs(Me, "Height"))
            End If
        End Set
    End Property

    <Units("lbs")> _
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, False, False, False)> _
    Public Property HoldDownStrength As Double
        Get
            Return Me.lHoldDownStrength
        End Get
        Set(value As Double)
            If value < 0.0 Then
                Throw New Exception("Value must be greater than or equal to zero.")
            Else
                lHoldDownStrength = value
                OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
            End If
        End Set
    End Property

    Public Property IsRemovedDuringRetrofit As Boolean
        Get
            Return Me.lIsRemovedDuringRetrofit
        End Get
        Set(value As Boolean)
            ' The flag passed to ToggleEntitiyVisibility is True only for a retrofit assembly in
            ' BeforeRetrofit view, or for a non-retrofit assembly in AfterRetrofit view on a wall
            ' marked removed. With no assembly it is False. CadPanel_ViewModeChanged applies the
            ' same rule.
            lIsRemovedDuringRetrofit = value
            Dim lCadPanel As CadPanel = CType(Me.CadPanel, CadPanel)
            Dim visible As Boolean = lSheathingAssembly IsNot Nothing AndAlso (((lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) > 0 AndAlso lCadPanel.ViewMode = ViewModeEnum.BeforeRetrofit) OrElse ((lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = 0 AndAlso lCadPanel.ViewMode = ViewModeEnum.AfterRetrofit AndAlso IsRemovedDuringRetrofit))
            lCadPanel.ToggleEntitiyVisibility(Me, visible)

            OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
        End Set
    End Property

    Public Property LayoutBox As BoxRotated
        Get
            Return Me.lLayoutBox
        End Get
        Friend Set(value As BoxRotated)
            lLayoutBox = value
        End Set
    End Property

    <Units("in")> _
    Public ReadOnly Property Length As Double
        Get
            Return Me.lLength
        End Get
    End Property

    Public ReadOnly Property Level As LevelBase
        Get
            Return Me.lLevel
        End Get
    End Property

    Public ReadOnly Property Midpoint As Vector2d
        Get
            Return Me.lMidpoint
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy, so callers cannot change the stored direction.
    ''' </summary>
    Public ReadOnly Property Orientation As Vector2d
        Get
            Return Me.lOrientation.Clone
        End Get
    End Property

    Public Property OverrideHeight As Boolean
        Get
            Return Me.lOverrideHeight
        End Get
        Set(value As Boolean)
            ' Turning the override off snaps height back to the level's story height; turning it
            ' on keeps the current height.
            lOverrideHeight = value
            If Not lOverrideHeight Then
                lHeight = Level.StoryHeight
            End If

            OnChanged(New ObjectChangedEventArgs(Me, "OverrideHeight"))
        End Set
    End Property

    <Units("in")> _
    Public ReadOnly Property Point0 As Vector2d
        Get
            Return Me.lPoint0
        End Get
    End Property

    <Units("in")> _
    Public ReadOnly Property Point1 As Vector2d
        Get
            Return Me.lPoint1
        End Get
    End Property

    Public Property SheathingAssembly As SheathingAssembly
        Get
            Return lSheathingAssembly
        End Get
        Set(value As SheathingAssembly)
            ' Changing the assembly needs the entity and the current list open. If the entity was
            ' closed, both are opened here and the entity closed after, with the list closed only
            ' if it was closed before. If the entity was already open, the list is left as it is.
            Dim wasOpen As Boolean = IsOpen
            Dim wasListOpen As Boolean = Me.CadPanel.CurrentEntityList.IsOpen
            If Not wasOpen Then
                Me.CadPanel.CurrentEntityList.Open()
                Me.Open()
            End If

            ' Handlers move from the old assembly to the new one, so only the current assembly's
            ' changes and deletion reach this wall.
            If lSheathingAssembly IsNot Nothing Then
                RemoveHandler lSheathingAssembly.Changed, AddressOf SheathingAssembly_Changed
                RemoveHandler lSheathingAssembly.Deleted, AddressOf SheathingAssembly_Deleted
            End If
            lSheathingAssembly = value
            If lSheathingAssembly IsNot Nothing Then
                AddHandler lSheathingAssembly.Changed, AddressOf SheathingAssembly_Changed
                AddHandler lSheathingAssembly.Deleted, AddressOf SheathingAssembly_Deleted
            End If
            ' Length pinning and grips follow the new assembly before listeners are notified.
            UpdateConstrainedLength(Me)

            If Not wasOpen Then
                Me.Close()
                If Not wasListOpen Then Me.CadPanel.CurrentEntityList.Close()
            End If

            OnChanged(New ObjectChangedEventArgs(Me, "SheathingAssembly"))
        End Set
    End Property

    <Units("ft")> _
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, True, False, False)> _
    Public Property SumFullHeight As Double
        Get
            Return Me.lSumFullHeight
        End Get
        Set(value As Double)
            If lSumFullHeight = value Then
            Else
                ' Negative sums throw. Zero is stored and, when SumOpenArea is also zero, replaced
                ' by the wall length in UpdateStatusLocal.
                If value < 0.0 Then
                    Throw New Exception("Value must be greater than zero.")
                Else
                    lSumFullHeight = value
                    OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
                End If
            End If
        End Set
    End Property

    <Units("ft2")> _
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, False, False, False)> _
    Public Property SumOpenArea As Double
        Get
            Return Me.lSumOpenArea
        End Get
        Set(value As Double)
            If lSumOpenArea = value Then
            Else
                If value < 0.0 Then
                    Throw New Exception("Value must be greater than or equal to zero.")
                Else
                    lSumOpenArea = value
                    OnChanged(New ObjectChangedEventArgs(Me, "SumOpenArea"))
                End If
            End If
        End Set
    End Property

    Public Property UseSimplifiedQot As Boolean
        Get
            Return Me.lUseSimplifiedQot
        End Get
        Set(value As Boolean)
            ' Only walls on a Middle level accept a change. On other levels the assignment is
            ' ignored and no change event fires.
            If Me.lLevel.LevelType <> LevelTypeEnum.Middle Then
            Else
                lUseSimplifiedQot = value
                OnChanged(New ObjectChangedEventArgs(Me, "UseSimplifiedQot"))
            End If
        End Set
    End Property

    Public ReadOnly Property TextLayoutBox0() As BoxRotated
        Get
            Return Me.lTextLayoutBox0
        End Get
    End Property

    Public ReadOnly Property TextLayoutBox1() As BoxRotated
        Get
            Return Me.lTextLayoutBox1
        End Get
    End Property

    Private Sub Building_WallWidthChanged(sender As Object, e As EventArgs)
        cShearwall.CalculateLayoutBoxes(Me)
    End Sub

    ''' <summary>
    ''' Invalidates the entity before the label boxes are rebuilt at the new scale.
    ''' </summary>
    Private Sub Layout_AnnotationScaleChanged(sender As Object, e As AnnotationScaleChangedEventArgs)
        EntityList.Invalidate(Me)
        cShearwall.CalculateLayoutBoxes(Me)
    End Sub

    Private Sub CadPanel_ViewModeChanged(sender As Object, e As EventArgs)
        Dim lCadPanel As CadPanel = CType(Me.CadPanel, CadPanel)
        Dim visible As Boolean = lSheathingAssembly IsNot Nothing AndAlso (((lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) > 0 AndAlso lCadPanel.ViewMode = ViewModeEnum.BeforeRetrofit) OrElse ((lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = 0 AndAlso lCadPanel.ViewMode = ViewModeEnum.AfterRetrofit AndAlso IsRemovedDuringRetrofit))
        lCadPanel.ToggleEntitiyVisibility(Me, visible)
    End Sub

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Zero tolerance: only exactly coincident end points are rejected.
        If Vector2d.Eq(Me.Point0, Me.Point1, 0.0) Then
            msg = "Zero length line at " & Me.Point0.ToString
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Grip 0 always moves Point0 freely. With a fixed-length assembly, grip 1 is a LinearGrip tied
    ''' to grip 0 that receives this entity as its IeAngle, so GetAngle supplies the wall angle.
    ''' Otherwise Point1 gets a free grip.
    ''' </summary>
    Protected Overrides Sub CreateGrips()

        lGrips.Clear()

        Dim g0 As New Grip(Me, 0, lPoint0)
        lGrips.Add(g0)
        If Me.isFixedLength Then
            Dim g1 As New LinearGrip(Me, 1, lPoint1, Me)
            lGrips.Add(g1)
            g1.ConstrainingGrips.Add(g0)
        Else
            lGrips.Add(New Grip(Me, 1, lPoint1))
        End If

        OnGripsCreated(New EventArgs)

    End Sub

    Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
        Return lAngle
    End Function

    ''' <summary>
    ''' Builds label text from cached values, so it reflects the last status update. Vmax reports
    ''' the assembly Fmax in kips for absolute-force assemblies and Fmax × length / 12000 otherwise;
    ''' a 120 in wall scales Fmax by 0.01.
    ''' </summary>
    Public Shared Function GetLabel(sw As eShearwall, labelType As ShearwallLabelTypeEnum) As String
        Select Case labelType
            Case ShearwallLabelTypeEnum.AspectRatio
                Return sw.lAspectRatio.ToString("0.#") & ":1"
            Case ShearwallLabelTypeEnum.Assembly
                If sw.SheathingAssembly Is Nothing Then Return "unknown"
                Return sw.lSheathingAssembly.VerboseName
            Case ShearwallLabelTypeEnum.Length
                Return Units.GetFormattedString(sw.lLength, "in", "0'-0 0/0""")
            Case ShearwallLabelTypeEnum.Name
                Return sw.Name
            Case ShearwallLabelTypeEnum.None
                Return ""
            Case ShearwallLabelTypeEnum.Status
                ' Status appears alone when the validation log is empty; otherwise it is followed
                ' by the log.
                If sw.ValidationLog = "" Then
                    Return sw.Status
                Else
                    Return sw.Status & ": " & sw.ValidationLog
                End If
            Case ShearwallLabelTypeEnum.SumFullHeight
                Return "full-height = " & Units.GetFormattedString(sw.lSumFullHeight, "ft", "0'-0 0/0""")
            Case ShearwallLabelTypeEnum.SumOpenArea
                If sw.lSumOpenArea = 0 Then
                    Return "solid"
                Else
                    Return "open = " & Units.GetFormattedString(sw.lSumOpenArea, "ft2", "0.0")
                End If
            Case ShearwallLabelTypeEnum.Qperf
                Return "Qperf = " & sw.lFactorQperf.ToString("0.00")
            Case ShearwallLabelTypeEnum.Qot
                If sw.UseSimplifiedQot Then
                    Return "Qot(simple) = " & sw.lFactorQot.ToString("0.00")
                Else
                    Return "Qot = " & sw.lFactorQot.ToString("0.00")
                End If
            Case ShearwallLabelTypeEnum.Qtotal
                Return "Qtotal = " & sw.FactorQtotal.ToString("0.00")
            Case ShearwallLabelTypeEnum.Vmax
                If sw.lSheathingAssembly Is Nothing Then Return "no assembly"
                If (sw.lSheathingAssembly.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) <> 0 Then
                    Return "Vmax = " & sw.lSheathingAssembly.Fmax.ToString("0.0") & " kips"
                Else
                    Return "Vmax = " & (sw.lSheathingAssembly.Fmax * sw.lLength / 12000).ToString("0.0") & " kips"
                End If
            Case ShearwallLabelTypeEnum.UnitGravityLoadPerArea
                If sw.UseSimplifiedQot Then
                    ' Returned through the function-name assignment once execution leaves the
                    ' Select.
                    GetLabel = "Gravity N/A"
                Else
                    Return "Grav. = " & Units.GetFormattedString(sw.lGravityAreaLoad, "psf", "0.#")
                End If
            Case ShearwallLabelTypeEnum.UnitGravityLoadPerLength
                If sw.UseSimplifiedQot Then
                    Return "Gravity N/A"
                Else
                    Return "Grav. = " & Units.GetFormattedString(sw.lGravityUnitLoad, "plf", "0.#")
                End If
            Case ShearwallLabelTypeEnum.TotalGravityLoad
                If sw.UseSimplifiedQot Then
                    Return "grav. N/A, simplified approach used"
                Else
                    Return "grav. = " & Units.GetFormattedString(sw.lGravitylLoad, Units.GetUnits("kips"), Units.GetUnits("kips"), "0.#")
                End If
            Case ShearwallLabelTypeEnum.HoldDownStrength
                Return "HD = " & Units.GetFormattedString(sw.lHoldDownStrength, Units.GetUnits("lbs"), Units.GetUnits("lbs"), "#,##0.#")
            Case ShearwallLabelTypeEnum.GravityLevelsAbove
                Return "(" & sw.lGravityLevels.ToString & ") levels above"
            Case ShearwallLabelTypeEnum.GravityTribWidth
                Return Units.GetFormattedString(sw.GravityTribWidth, "ft", "0'-0 0/0""")
            Case Else
                Return sw.Name
        End Select
    End Function

    ''' <summary>
    ''' Maximum wall height and story height both feed UpdateStatusLocal, through the height factor
    ''' and the default height, so a change to either re-runs it.
    ''' </summary>
    Private Sub Level_MaxWallHeightChanged(sender As Object, e As EventArgs)
        UpdateStatus()
    End Sub

    Private Sub Level_StoryHeightChanged(sender As Object, e As EventArgs)
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Binds the wall to the active level. With no active level it returns right after the base
    ''' constructor, leaving no level, handlers or grips. Only bottom-level walls follow view-mode
    ''' changes. Gravity levels default to the number of levels above this one.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cShearwall)))
        Dim lCadPanel As CadPanel = CType(eLst.CadPanel, CadPanel)
        If lCadPanel.Document.ActiveLevel Is Nothing Then Exit Sub
        lLevel = lCadPanel.Document.ActiveLevel

        Me.EntityUIState = lLevel.EntityUIState
        If lLevel.LevelType = LevelTypeEnum.Bottom Then
            AddHandler lLevel.Building.CadPanel.ViewModeChanged, AddressOf CadPanel_ViewModeChanged
        End If
        lGravityLevels = lLevel.Building.GetNumberOfLevelsAbove(lLevel)
        lHeight = lLevel.StoryHeight

        AddHandler lLevel.MaxWallHeightChanged, AddressOf Level_MaxWallHeightChanged
        AddHandler lLevel.StoryHeightChanged, AddressOf Level_StoryHeightChanged

        ' Status is computed once before the point handlers are attached, while both points still
        ' hold their initial values.
        UpdateStatus()
        Me.EntityClass.AddValidationHandlers(Me, lPoint0)
        Me.EntityClass.AddValidationHandlers(Me, lPoint1)
        AddHandler lPoint0.Validated, AddressOf Point_Validated
        AddHandler lPoint1.Validated, AddressOf Point_Validated

        AddHandler eLst.AnnotationScaleChanged, AddressOf Layout_AnnotationScaleChanged
        AddHandler lCadPanel.Document.WallWidthChanged, AddressOf Building_WallWidthChanged

        CreateGrips()

    End Sub

    ''' <summary>
    ''' Runs after either point is accepted. Orientation is the unit vector from Point0 to Point1.
    ''' Length is updated only for free-length walls, converted from drawing units to inches.
    ''' AngleUI folds the direction into roughly (−90°, 90°]: 135° becomes −45°, 180° becomes 0° and
    ''' −90° becomes 90°.
    ''' </summary>
    Private Sub Point_Validated(sender As Object, e As EventArgs)

        Vector2d.Assign(Vector2d.UnitVector(lPoint1 - lPoint0), lOrientation)
        lAngle = Vector2d.Angle(lOrientation)
        If Not isFixedLength Then lLength = Units.Convert(Vector2d.Distance(lPoint0, lPoint1), CadPanel.LengthUnits, Units.GetUnits("in"))
        Vector2d.Assign(Vector2d.InterpolatedPoint(lPoint1, lPoint0, 0.5), lMidpoint)


        lAngleUI = Math.Atan2(lOrientation(1), lOrientation(0))
        lAngleUI *= 180 / Math.PI
        If Math.Round(lAngleUI, 0) > 90.0 Then
            lAngleUI -= 180.0
        End If
        If Math.Round(lAngleUI, 0) <= -90 Then
            lAngleUI += 180.0
        End If

        cShearwall.CalculateLayoutBoxes(Me)

    End Sub

    ''' <summary>
    ''' Attached only for fixed-length walls. Moving Point1 re-aims the wall at it; moving Point0
    ''' keeps the orientation. Either way Point1 is placed at Point0 + orientation × length with
    ''' validation off, which keeps this handler from re-entering and keeps the length unchanged.
    ''' </summary>
    Private Sub Point_Validating(sender As Object, e As EventArgs)

        If sender Is lPoint1 Then
            Vector2d.Assign(Vector2d.UnitVector(lPoint1 - lPoint0), lOrientation)
            lAngle = Vector2d.Angle(lOrientation)
        End If

        lPoint1.CausesValidation = False
        Vector2d.Assign(lPoint0 + lOrientation * lLength, lPoint1)
        lPoint1.CausesValidation = True
        Vector2d.Assign(Vector2d.InterpolatedPoint(lPoint1, lPoint0, 0.5), lMidpoint)

        lAngleUI = Math.Atan2(lOrientation(1), lOrientation(0))
        lAngleUI *= 180 / Math.PI
        If Math.Round(lAngleUI, 0) > 90.0 Then
            lAngleUI -= 180.0
        End If
        If Math.Round(lAngleUI, 0) <= -90 Then
            lAngleUI += 180.0
        End If

        cShearwall.CalculateLayoutBoxes(Me)

    End Sub

    ''' <summary>
    ''' Assembly edits may change the fixed length and the factors. The outgoing change event wraps
    ''' the assembly's own event arguments.
    ''' </summary>
    Private Sub SheathingAssembly_Changed(sender As Object, e As ObjectChangedEventArgs)
        UpdateConstrainedLength(Me)
        UpdateStatus()
        OnChanged(New ObjectChangedEventArgs(Me, "SheathingAssembly", e))
    End Sub

    ''' <summary>
    ''' Deletion clears the assembly through the property setter. The list and entity are opened
    ''' first, and only what was opened here is closed again.
    ''' </summary>
    Private Sub SheathingAssembly_Deleted(sender As Object, e As EventArgs)

        Dim listIsOpen As Boolean = Me.CadPanel.CurrentEntityList.IsOpen
        Dim entityIsOpen As Boolean = IsOpen
        If Not listIsOpen Then
            Me.CadPanel.CurrentEntityList.Open()
        End If
        If Not entityIsOpen Then
            Me.Open()
        End If

        Me.SheathingAssembly = Nothing

        If Not entityIsOpen Then
            Me.Close()
        End If
        If Not listIsOpen Then
            Me.CadPanel.CurrentEntityList.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads the fixed-length state from the assembly; no assembly means a free length. A fixed
    ''' length moves Point1 along the current orientation and rebuilds the layout boxes. Validating
    ''' handlers are added when the state becomes fixed and removed when it becomes free, so they
    ''' are never attached twice. Grips are rebuilt on every call because grip 1's type depends on
    ''' the state.
    ''' </summary>
    Private Shared Sub UpdateConstrainedLength(sw As eShearwall)
        Dim newFixedLength As Boolean
        If sw.lSheathingAssembly Is Nothing Then
            newFixedLength = False
        Else
            newFixedLength = sw.lSheathingAssembly.IsFixedLength
        End If

        If newFixedLength Then
            sw.lLength = sw.lSheathingAssembly.FixedLength
            sw.lPoint1.CausesValidation = False

            Vector2d.Assign(sw.lPoint0 + sw.lOrientation * sw.lLength, sw.lPoint1)
            sw.lPoint1.CausesValidation = True

            If newFixedLength <> sw.isFixedLength Then
                AddHandler sw.lPoint0.Validating, AddressOf sw.Point_Validating
                AddHandler sw.lPoint1.Validating, AddressOf sw.Point_Validating
            End If

            cShearwall.CalculateLayoutBoxes(sw)
        Else
            If newFixedLength <> sw.isFixedLength Then
                RemoveHandler sw.lPoint0.Validating, AddressOf sw.Point_Validating
                RemoveHandler sw.lPoint1.Validating, AddressOf sw.Point_Validating
            End If
        End If
        sw.isFixedLength = newFixedLength
        sw.CreateGrips()
    End Sub

    Public Overrides ReadOnly Property IOPropertyNames As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property

    ''' <summary>
    ''' SheathingAssembly is looked up in the building's assembly collection and Layer in the
    ''' panel's layer dictionary. Other property names are ignored here.
    ''' </summary>
    Public Overrides Sub SetCustomTableProperty(propertyName As String, propertyValue As String)
        If propertyName = "SheathingAssembly" Then
            Me.SheathingAssembly = lLevel.Building.SheathingAssemblies(propertyValue)
        End If
        If propertyName = "Layer" Then
            Me.Layer = Me.CadPanel.LayerDictionary(propertyValue)
        End If
    End Sub

    Public Overrides Sub ReadSpecialData(sr As IO1.Rdr)
    End Sub

    Public Overrides Sub WriteSpecialData(sw As System.IO.StreamWriter)
    End Sub

End Class
