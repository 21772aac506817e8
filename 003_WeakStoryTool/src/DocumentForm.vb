' Holds one building document: its levels, sheathing layers and assemblies, a CAD panel where
' level outlines and shearwalls are drawn, and the evaluation of the ground story before and after
' retrofit in X and Y. Edits flow in through CAD entity-list events and level weight and shape
' events, which keep each level's shearwall list, weights above and torsional rotations current.
' Changes reach OnChanged, the base runs UpdateStatusLocal, and valid input may go straight on to
' Analyze. Analyze runs the levels, then both evaluation sets, then UpdateEvaluationLog (which
' classifies each direction through EvaluateRetrofit) and UpdatePerformanceLog. The shared
' evaluation functions read the spectral coefficient and POE factor tables that the constructor
' loads once.
Imports Windows = System.Windows
Imports System.IO
Imports TormeVex
Imports System.Drawing.Drawing2D
Imports System.Deployment.Application
Imports MainClassLibrary

Partial Public Class DocumentForm
    Inherits MainClassLibrary.ApplicationFramework.DocumentForm


    ''' <summary>
    ''' Bit flags, so report sections combine with Or and Paginate tests each bit on its own; the
    ''' default 1 Or 2 Or 4 Or 16 = 23 selects everything except the wall table.
    ''' </summary>
    <Flags()> _
    Public Enum IncludeInReportEnum
        None = 0
        GeneralProperties = 1
        SheatingAssemblies = 2
        WallLayout = 4
        WallTable = 8
        Summary = 16
    End Enum

#Region "Private member fields"

    ''' <summary>
    ''' Returned by the IOPropertyNames override in the file read/write region below, as the
    ''' document-level property names handled together with the file.
    ''' </summary>
    Private Shared lIOPropertyNames() As String = {"NumberOfLevels", "WallWidth", "ShortPeriodMCEAcceleration", "IncludeInReport", "POEMode"}
    Private lEvaluationLog As String
    ''' <summary>
    ''' Both sets are built with this document as owner; the True/False argument separates the
    ''' after-retrofit set from the before-retrofit set. Analyze always computes the before set, and
    ''' computes this one only when some direction has a retrofit.
    ''' </summary>
    Private lEvaluationSetAfterRetrofit As EvaluationSet = New EvaluationSet(Me, True)
    Private lEvaluationSetBeforeRetrofit As EvaluationSet = New EvaluationSet(Me, False)
    ''' <summary>
    ''' Per-direction evaluation flags written by EvaluateRetrofit through the default
    ''' EvaluationStatus property and read by Analyze and both log builders.
    ''' </summary>
    Private lEvaluationStatusX As EvaluationStatusEnum
    Private lEvaluationStatusY As EvaluationStatusEnum
    Private lHasRetrofitX As Boolean
    Private lHasRetrofitY As Boolean
    ''' <summary>
    ''' Ground-story strength limits per direction, filled in by EvaluateRetrofit: the maximum from
    ''' GetMaxGroundStrength, the estimated minimum from GetMinEstimatedGroundStrength, and the
    ''' minimum as the lower of 0.9 times the maximum and the estimated minimum.
    ''' </summary>
    Private lMaxGroundStrengthX As Double
    Private lMaxGroundStrengthY As Double
    Private lMinGroundStrengthX As Double
    Private lMinGroundStrengthY As Double
    Private lMinEstimatedGroundStrengthX As Double
    Private lMinEstimatedGroundStrengthY As Double
    ''' <summary>
    ''' Selects which POE factors the evaluation uses: the keys are POEEnum.OD + lPOEMode and
    ''' POEEnum.OSL + lPOEMode.
    ''' </summary>
    Private lPOEMode As POEEnum = POEEnum.P20
    ''' <summary>
    ''' Keyed by a POE value plus POEEnum.OD or POEEnum.OSL; filled once from an embedded resource
    ''' by ReadSpectralCapacityData.
    ''' </summary>
    Private lPOEFactors As MainClassLibrary.Dictionary(Of POEEnum, Double) = New MainClassLibrary.Dictionary(Of POEEnum, Double)
    Private lPerformanceLog As String
    Private lRetrofitInadequteReasonX As String
    Private lRetrofitInadequteReasonY As String
    Private lRetrofitReasonX As String
    Private lRetrofitReasonY As String
    ''' <summary>
    ''' Keyed by an Or of drift criterion (OSL or OD), optionally CdIsOne, and one of gammaU, alphaU
    ''' or alphaW, giving twelve entries read by ReadSpectralCapacityData.
    ''' </summary>
    Private lSpectralCoefficients As MainClassLibrary.Dictionary(Of SpectralCoefficientEnum, Double) = New MainClassLibrary.Dictionary(Of SpectralCoefficientEnum, Double)

    Private lActiveControlType As ControlTypeEnum
    Private lActiveAssembly As SheathingAssembly
    Private lActiveLevel As LevelBase
    Private lCadPanel As CadPanel
    Private lGroundLevel As GroundLevel
    Private ignoreEntityListChanged As Boolean

    ''' <summary>
    ''' All report sections except the wall table are on by default.
    ''' </summary>
    Private lIncludeInReport As IncludeInReportEnum = IncludeInReportEnum.GeneralProperties Or IncludeInReportEnum.SheatingAssemblies Or IncludeInReportEnum.WallLayout Or IncludeInReportEnum.Summary
    Private lIsAnalysisValid As Boolean
    ''' <summary>
    ''' The three dictionaries take the document as owner; the constructor hooks their ListChanged1
    ''' events to Dictionary_Changed.
    ''' </summary>
    Private lLevels As LevelDictionary = New LevelDictionary(Me)
    Private lSheathingLayers As SheathingLayerDictionary = New SheathingLayerDictionary(Me)
    Private lSheathingAssemblies As SheathingAssemblyDictionary = New SheathingAssemblyDictionary(Me)
    Private lShortPeriodMCEAcceleration As Double = 1
    ''' <summary>
    ''' Ten rotations, indices 0 to 9, written by Level_ShapeChanged; the constructor sizes the
    ''' array before the first levels are created.
    ''' </summary>
    Private lTorsionalBackboneRotations() As Double
    ''' <summary>
    ''' Starts at 0, so the first Level_ShapeChanged call always falls outside the 10% deadband and
    ''' fills the rotations.
    ''' </summary>
    Private lTorsionalRotationDimension As Double
    ''' <summary>
    ''' The one property control currently docked in the form; ShowControl swaps it.
    ''' </summary>
    Private lVisibleUC As BaseControl
    ''' <summary>
    ''' Default of 6; the WallWidth attribute gives inches as its unit.
    ''' </summary>
    Private lWallWidth As Double = 6
    Private lWeight As Double

    ''' <summary>
    ''' The four property controls are created once and reused; ShowControl adds and removes them
    ''' from Controls, and Paginate shows each one before paginating it.
    ''' </summary>
    Private ucLevels As LevelsControl = New LevelsControl
    Private ucGeneral As GeneralPropertiesControl = New GeneralPropertiesControl
    Private ucSheathingAssemblies As AssembliesControl = New AssembliesControl
    Private ucSummary As SummaryControl = New SummaryControl

#End Region 'Private member fields

#Region "Public events"

    Public Event Analyzed As EventHandler
    Public Event ActiveAssemblyChanged As EventHandler
    Public Event ActiveControlTypeChanged As EventHandler
    Public Event ActiveLevelChanged As EventHandler
    Public Event ActiveLevelChanging As EventHandler
    Public Event TorsionalRotationsChanged As EventHandler
    Public Event WallWidthChanged As EventHandler

#End Region 'Public events

#Region "Public constants (file output)"

    ''' <summary>
    ''' Shared fonts for printed and file output, one instance for all documents.
    ''' </summary>
    Friend Shared fontHeader0 As Font = New System.Drawing.Font("Arial", 14.0!, FontStyle.Bold)
    Friend Shared fontHeader1 As Font = New System.Drawing.Font("Arial", 12.0!, FontStyle.Bold)
    Friend Shared fontHeader2 As Font = New System.Drawing.Font("Arial", 11.0!, FontStyle.Italic)
    Friend Shared fontFixedWidth As Font = New System.Drawing.Font("Courier New", 10.0!)
    Friend Shared fontNormal As Font = New System.Drawing.Font("Arial", 10.0!)
    Friend Shared fontLog As Font = New System.Drawing.Font("Courier New", 10.0!)

    Friend textBrush As SolidBrush = New SolidBrush(Color.Black)

    ''' <summary>
    ''' Passed to the CAD layout's print settings in the constructor and in Paginate, and returned
    ''' to the CAD panel on each page-settings request.
    ''' </summary>
    Private Const titleMargin As Integer = 25

#End Region 'Public constants (file output)

#Region "Public properties"

    Public ReadOnly Property ActiveControlType() As ControlTypeEnum
        Get
            Return lActiveControlType
        End Get
    End Property

    ''' <summary>
    ''' The active level decides which CAD entities are visible and which level receives drawn or
    ''' pasted entities.
    ''' </summary>
    Public Property ActiveLevel() As LevelBase
        Get
            Return lActiveLevel
        End Get
        Set(ByVal Value As LevelBase)
            ' Assigning the same level does nothing, so no events fire and the undo history
            ' survives.
            If lActiveLevel Is Value Then Return
            ' Pending CAD transactions are committed and the undo stack emptied, so no undo can
            ' reach back across a level switch into another level's entities.
            lCadPanel.FlushAllTransactions()
            lCadPanel.UndoStack.Clear()

            Dim b As LevelBase
            ' Listeners get ActiveLevelChanging while the old level is still active, and
            ' ActiveLevelChanged only after visibility has been updated.
            RaiseEvent ActiveLevelChanging(Me, New EventArgs)
            If lActiveLevel IsNot Nothing Then
                lActiveLevel.IsActive = False
            End If
            lActiveLevel = Value

            If lActiveLevel IsNot Nothing Then
                ' Only the bottom level may stay in the after-retrofit view; switching to any
                ' other level while in that mode drops the panel back to the before-retrofit view.
                If lActiveLevel.LevelType <> LevelTypeEnum.Bottom AndAlso CadPanel.ViewMode = ViewModeEnum.AfterRetrofit Then
                    CadPanel.ViewMode = ViewModeEnum.BeforeRetrofit
                End If
                lActiveLevel.IsActive = True
            End If

            'Show only the entities in the active level.
            lCadPanel.EntityUIStateDictionary.Open()
            ' Each level's UI state hides its entities unless the level is the active one, so only
            ' one level's drawing shows at a time; Open and Close bracket each batch of changes.
            For Each b In lLevels
                b.EntityUIState.Open()
                If b.IsActive Then
                    b.EntityUIState.HideEntities = False
                Else
                    b.EntityUIState.HideEntities = True
                End If
                b.EntityUIState.Close()
            Next
            lCadPanel.EntityUIStateDictionary.Close()

            RaiseEvent ActiveLevelChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property ActiveAssembly() As SheathingAssembly
        Get
            Return lActiveAssembly
        End Get
        Set(ByVal Value As SheathingAssembly)
            ' Raises ActiveAssemblyChanged on every assignment, including a repeat of the same
            ' assembly or Nothing.
            lActiveAssembly = Value
            RaiseEvent ActiveAssemblyChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property CadPanel() As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    Public ReadOnly Property EvaluationLog() As String
        Get
            Return lEvaluationLog
        End Get
    End Property

    Public ReadOnly Property EvaluationSetAfterRetrofit() As EvaluationSet
        Get
            Return lEvaluationSetAfterRetrofit
        End Get
    End Property

    Public ReadOnly Property EvaluationSetBeforeRetrofit() As EvaluationSet
        Get
            Return lEvaluationSetBeforeRetrofit
        End Get
    End Property

    ''' <summary>
    ''' Default property, so the evaluation code writes b(imod) for a direction's flags. The getter
    ''' returns the X field only when the argument equals X and the Y field otherwise; the setter
    ''' writes the X field whenever the X bit is set.
    ''' </summary>
    Default Public Property EvaluationStatus(ByVal direction As BackboneTypeEnum) As EvaluationStatusEnum
        Get
            If direction = BackboneTypeEnum.X Then Return lEvaluationStatusX
            Return lEvaluationStatusY
        End Get
        Set(ByVal value As EvaluationStatusEnum)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lEvaluationStatusX = value
            Else
                lEvaluationStatusY = value
            End If
        End Set
    End Property

    Public ReadOnly Property GroundLevel() As GroundLevel
        Get
            Return lGroundLevel
        End Get
    End Property

    ''' <summary>
    ''' The setter is Friend, so only code in this assembly marks a direction as retrofitted; both
    ''' accessors pick X only for exactly X.
    ''' </summary>
    Public Property HasRetrofit(ByVal dir As BackboneTypeEnum) As Boolean
        Get
            If dir = BackboneTypeEnum.X Then Return lHasRetrofitX
            Return lHasRetrofitY
        End Get
        Friend Set(ByVal value As Boolean)
            If dir = BackboneTypeEnum.X Then
                lHasRetrofitX = value
            Else
                lHasRetrofitY = value
            End If
        End Set
    End Property

    Public Property IncludeInReport() As IncludeInReportEnum
        Get
            Return lIncludeInReport
        End Get
        Set(ByVal value As IncludeInReportEnum)
            ' An unchanged value returns before OnChanged, so no change is recorded.
            If value = lIncludeInReport Then Return
            ' Clearing every section is turned into GeneralProperties only, so the setting never
            ' stores None; Paginate prints general properties in any case.
            If value = IncludeInReportEnum.None Then value = IncludeInReportEnum.GeneralProperties
            lIncludeInReport = value
            ' OnChanged treats this property name specially: the document is marked changed but no
            ' status update or auto-analysis runs.
            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, NameOf(IncludeInReport)))
        End Set
    End Property

    Public ReadOnly Property Levels() As LevelDictionary
        Get
            Return lLevels
        End Get
    End Property

    Public Shadows ReadOnly Property MainForm() As MainForm
        Get
            ' Narrows the base form's MainForm to this application's MainForm so its status strip,
            ' buttons and label are reachable.
            Return DirectCast(MyBase.MainForm, MainForm)
        End Get
    End Property

    ''' <summary>
    ''' This and the following per-direction properties use the X field whenever the argument has
    ''' the X bit set, and the Y field otherwise.
    ''' </summary>
    Public Property MaxGroundStrength(ByVal direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lMaxGroundStrengthX
            Return lMaxGroundStrengthY
        End Get
        Set(ByVal value As Double)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lMaxGroundStrengthX = value
            Else
                lMaxGroundStrengthY = value
            End If
        End Set
    End Property

    Public Property MinGroundStrength(ByVal direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lMinGroundStrengthX
            Return lMinGroundStrengthY
        End Get
        Set(ByVal value As Double)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lMinGroundStrengthX = value
            Else
                lMinGroundStrengthY = value
            End If
        End Set
    End Property

    Public Property MinEstimatedGroundStrength(ByVal direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lMinEstimatedGroundStrengthX
            Return lMinEstimatedGroundStrengthY
        End Get
        Set(ByVal value As Double)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lMinEstimatedGroundStrengthX = value
            Else
                lMinEstimatedGroundStrengthY = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of levels including the ground level; the validation attribute sets a minimum of 3,
    ''' which the setter also enforces.
    ''' </summary>
    <MainClassLibrary.NumericValidationAttributes(MainClassLibrary.UseRangeEnum.Minimum, 3, 1, False, False, False)> _
    Public Property NumberOfLevels() As Integer
        Get
            Return lLevels.Count
        End Get
        Set(ByVal Value As Integer)
            If Value < 3 Then Throw New Exception("Number of levels including ground must be greater than or equal to three.")
            ' BeginEdit is called only when the document is not already open for edit, and EndEdit
            ' is matched to that, so calls from the constructor or other edits do not close the
            ' caller's edit session.
            Dim doOpenForEdit As Boolean = Me.IsOpenForEdit
            If Not doOpenForEdit Then Me.BeginEdit()

            Dim levelList As MainClassLibrary.List(Of LevelBase) = New MainClassLibrary.List(Of LevelBase)

            Dim oldSize As Integer = lLevels.Count
            Dim inc As Integer = Value - oldSize
            Dim newlevel As LevelBase
            Dim index As Integer

            'Open the dictionaries and entity lists.
            lCadPanel.EntityUIStateDictionary.Open()
            lCadPanel.CurrentEntityList.Open()
            If inc > 0 Then 'add levels
                For index = 0 To inc - 1
                    ' Only the very first level ever created is a GroundLevel; every later one is
                    ' an UpperLevel, so the ground level is built when the document first gets
                    ' levels.
                    If oldSize + index = 0 Then
                        newlevel = New GroundLevel(Me)
                    Else
                        newlevel = New UpperLevel(Me)
                    End If
                    AddHandler newlevel.ShapeChanged, AddressOf Level_ShapeChanged
                    AddHandler newlevel.WeightChanged, AddressOf Level_WeightChanged

                    'Set the level index and name
                    newlevel.Index = oldSize + index + 1
                    ' Index is 1-based and the name is zero-padded to two digits: growing from 3
                    ' to 5 levels creates "Level 04" and "Level 05". The name also names the
                    ' level's UI state and the shearwall tables written to file.
                    newlevel.Name = "Level " & newlevel.Index.ToString.PadLeft(2, "0"c)
                    newlevel.EntityUIState = New TormeVex.EntityUIState(lCadPanel, newlevel.Name)
                    lCadPanel.EntityUIStateDictionary.Add(newlevel.EntityUIState)
                    ' Colours cycle through twelve hues: level 12 gets hue 0 and level 13 gets hue
                    ' 1.
                    newlevel.ColorScheme = CType((oldSize + index + 1) Mod 12, MainClassLibrary.HueEnum)
                    ' Levels collect in a temporary list and go into lLevels with a single
                    ' AddRange.
                    levelList.Add(newlevel, False)
                Next
                lLevels.AddRange(levelList)

            ElseIf inc < 0 Then 'remove levels
                Dim lnames As New MainClassLibrary.List(Of String)
                Dim levelLayerList As New MainClassLibrary.List(Of TormeVex.EntityUIState)
                ' Removal takes levels from the top down: shrinking from 5 to 3 removes zero-based
                ' items 4 and 3, i.e. "Level 05" and "Level 04", after detaching their event
                ' handlers.
                For index = 0 To 0 - inc - 1
                    newlevel = Levels(oldSize - index - 1)
                    RemoveHandler newlevel.ShapeChanged, AddressOf Level_ShapeChanged
                    RemoveHandler newlevel.WeightChanged, AddressOf Level_WeightChanged
                    levelList.Add(newlevel, False)
                    lnames.Add(newlevel.Name, False)
                    levelLayerList.Add(newlevel.EntityUIState, False)
                Next
                'Remove entities appearing in the level layers being deleted.
                lCadPanel.CurrentEntityList.RemoveRange(lCadPanel.EntityUIStateDictionary.GetEntitiesOnUIState(lnames))
                lCadPanel.EntityUIStateDictionary.RemoveRange(levelLayerList)
                lLevels.RemoveRange(levelList)
            End If

            'Set the weights of the above levels and determine type
            Dim lev As LevelBase
            ' Walks from the roof down, giving each level the summed weight of all levels above
            ' it. With weights 50, 40, 30 for levels 1 to 3: level 3 gets 0, level 2 gets 30,
            ' level 1 gets 70.
            Dim tw As Double = 0
            For index = lLevels.Count - 1 To 0 Step -1
                lev = lLevels.Item(index)
                lev.WeightAbove = tw
                ' The ground level is typed Bottom; Levels is indexed from 0, so Levels(lev.Index)
                ' is the next level up. A missing ground outline is created and added to the
                ' drawing.
                If lev.Index = 1 Then
                    lev.LevelType = LevelTypeEnum.Bottom
                    lev.LevelAbove = CType(lev.Building.Levels(lev.Index), UpperLevel)
                    lev.Description = "Ground floor"
                    lGroundLevel = CType(lev, GroundLevel)
                    If lev.CadShape Is Nothing Then
                        lev.CadShape = New eLevel(lCadPanel.CurrentEntityList)
                        lCadPanel.CurrentEntityList.Add(lev.CadShape)
                    End If
                ElseIf lev.Index = Levels.Count Then
                    lev.LevelType = LevelTypeEnum.Top
                    lev.LevelAbove = Nothing
                    lev.Description = "Roof"
                    If lev.Shearwalls.Count > 0 Then
                        lCadPanel.CurrentEntityList.RemoveRange(lev.Shearwalls.ToArray)
                        lev.Shearwalls.Clear()
                    End If
                Else
                    lev.LevelType = LevelTypeEnum.Middle
                    lev.Description = lev.Name
                    lev.LevelAbove = CType(lev.Building.Levels(lev.Index), UpperLevel)
                End If
                tw = tw + lev.Weight
            Next

            ' Status is refreshed only after every level has its type, level above and weight
            ' above, since each level's status can depend on the others.
            For Each lev In lLevels
                lev.UpdateStatus()
            Next

            ' EndEdit runs before the entity list and dictionary close, and only when this call
            ' opened the edit.
            If Not doOpenForEdit Then Me.EndEdit("")
            lCadPanel.CurrentEntityList.Close()
            lCadPanel.EntityUIStateDictionary.Close()

        End Set
    End Property

    ''' <summary>
    ''' Stories are counted as levels minus one; setting 2 stories gives the minimum of 3 levels.
    ''' </summary>
    <MainClassLibrary.NumericValidationAttributes(MainClassLibrary.UseRangeEnum.Minimum, 2, 1, False, False, False)> _
    Public Property NumberOfStories() As Integer
        Get
            Return lLevels.Count - 1
        End Get
        Set(ByVal value As Integer)
            If value < 2 Then Throw New Exception("Number of stories including ground must be greater than or equal to two.")
            NumberOfLevels = value + 1
        End Set
    End Property

    Public ReadOnly Property PerformanceLog() As String
        Get
            Return lPerformanceLog
        End Get
    End Property

    Public Property POEMode() As POEEnum
        Get
            Return lPOEMode
        End Get
        Set(ByVal value As POEEnum)
            lPOEMode = value
            ' Raises a change even when the value is the same; the name is not one of the special
            ' cases in OnChanged, so a status update follows.
            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "POEMode"))
        End Set
    End Property

    Public Property RetrofitInadequteReason(ByVal direction As BackboneTypeEnum) As String
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lRetrofitInadequteReasonX
            Return lRetrofitInadequteReasonY
        End Get
        Set(ByVal value As String)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lRetrofitInadequteReasonX = value
            Else
                lRetrofitInadequteReasonY = value
            End If
        End Set
    End Property

    Public Property RetrofitReason(ByVal direction As BackboneTypeEnum) As String
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lRetrofitReasonX
            Return lRetrofitReasonY
        End Get
        Set(ByVal value As String)
            If (direction And BackboneTypeEnum.X) <> 0 Then
                lRetrofitReasonX = value
            Else
                lRetrofitReasonY = value
            End If
        End Set
    End Property

    Public ReadOnly Property SheathingLayers() As SheathingLayerDictionary
        Get
            Return lSheathingLayers
        End Get
    End Property

    Public ReadOnly Property SheathingAssemblies() As SheathingAssemblyDictionary
        Get
            Return lSheathingAssemblies
        End Get
    End Property

    ''' <summary>
    ''' Used as Sd throughout the evaluation: each spectral capacity is compared with it and
    ''' GetMinEstimatedGroundStrength solves for it.
    ''' </summary>
    <MainClassLibrary.NumericValidationAttributes(MainClassLibrary.UseRangeEnum.Minimum, 0, 1, True, False, False)> _
    Public Property ShortPeriodMCEAcceleration() As Double
        Get
            Return lShortPeriodMCEAcceleration
        End Get
        Set(ByVal value As Double)
            lShortPeriodMCEAcceleration = value
            ' The placeholder property name falls into the default branch of OnChanged, so the
            ' status is updated and may trigger auto-analysis.
            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "<?>"))
        End Set
    End Property

    Public ReadOnly Property TorsionalBackboneRotations() As Double()
        Get
            Return lTorsionalBackboneRotations
        End Get
    End Property

    <MainClassLibrary.NumericValidationAttributes(MainClassLibrary.UseRangeEnum.Both, 0, 8, True, False, False), MainClassLibrary.UnitsAttribute("in")> _
    Public Property WallWidth() As Double
        Get
            Return lWallWidth
        End Get
        Set(ByVal value As Double)
            ' Zero and negative values are rejected; WallWidthChanged fires before the document
            ' change is recorded.
            If value <= 0 Then Throw New Exception("Value must be between 0 and 8")
            lWallWidth = value
            RaiseEvent WallWidthChanged(Me, New EventArgs)
            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "WallWidth"))
        End Set
    End Property

    Public ReadOnly Property Weight() As Double
        Get
            ' Total weight of all levels above the ground level, as accumulated by NumberOfLevels
            ' and Level_WeightChanged.
            Return lGroundLevel.WeightAbove
        End Get
    End Property

    Public ReadOnly Property IsAnalysisValid() As Boolean
        Get
            Return lIsAnalysisValid
        End Get
    End Property

#End Region 'Public properties

#Region "Public subroutines"

    ''' <summary>
    ''' Runs the full analysis and rewrites the status label, logs and toolbar state from the
    ''' result.
    ''' </summary>
    Public Sub Analyze()
        ' Nothing is analysed while the input is invalid; lIsValid is set by UpdateStatusLocal.
        If Not lIsValid Then Return

        ' Three progress steps: levels, the before-retrofit set, and the after-retrofit set with
        ' the logs.
        MainForm.StatusStrip.StartProgress("Analyzing...", 3, "", Nothing)
        Dim level As LevelBase, index As Integer
        Dim log As String = ""
        Dim levelsAnalyzed As Boolean = True
        ' Levels are analysed from the roof down; the first failure marks the analysis invalid and
        ' stops the loop, with messages collected in log.
        For index = lLevels.Count - 1 To 0 Step -1
            level = lLevels(index)
            If Not level.Analyze(log) Then
                lIsAnalysisValid = False
                levelsAnalyzed = False
                Exit For
            End If
        Next

        If levelsAnalyzed Then
            MainForm.StatusStrip.Increase(1)

            If Not lEvaluationSetBeforeRetrofit.CalculateData(log) Then
                lIsAnalysisValid = False
            Else
                MainForm.StatusStrip.Increase(1)

                ' The after-retrofit set is calculated only when some direction has a retrofit;
                ' without one, AndAlso skips CalculateData and the logs are built from the before
                ' set alone.
                If (HasRetrofit(BackboneTypeEnum.X) OrElse HasRetrofit(BackboneTypeEnum.Y)) AndAlso Not lEvaluationSetAfterRetrofit.CalculateData(log) Then
                    lIsAnalysisValid = False
                Else
                    'Evaluate retrofit
                    UpdateEvaluationLog(Me)
                    UpdatePerformanceLog(Me)

                    MainForm.StatusStrip.Increase(1)

                    lIsAnalysisValid = True
                End If
            End If
        End If

        If lIsAnalysisValid Then
            ValidationLog = "Analysis complete" & vbLf & vbLf & "Validation log: " & ValidationLog
            MainForm.lblBuildingStatus.Text = "Input status: " & Status & ". Analysis complete."
        Else
            ValidationLog = "Analysis invalid: " & log & vbLf & vbLf & "Validation log: " & ValidationLog
            MainForm.lblBuildingStatus.Text = "Input status: " & Status & ". Analysis invalid."
        End If

        ' The label gets one sentence about existing performance, then one about the retrofit. For
        ' example, with retrofits in both directions, X adequate and Y not adequate but with
        ' EccentricityTooLarge set on Y, it reads "POSSIBLY ADEQUATE in the Y direction".
        If lIsAnalysisValid Then
            Dim existingXOK As Boolean = ((lEvaluationStatusX And EvaluationStatusEnum.ExistingPerformanceAdequate) > 0)
            Dim existingYOK As Boolean = ((lEvaluationStatusY And EvaluationStatusEnum.ExistingPerformanceAdequate) > 0)
            Dim retrofitXOK As Boolean = HasRetrofit(BackboneTypeEnum.X)
            Dim retrofitYOK As Boolean = HasRetrofit(BackboneTypeEnum.Y)
            Dim retrofitXAdequateOK As Boolean = ((lEvaluationStatusX And EvaluationStatusEnum.RetrofitPerformanceAdequate) > 0)
            Dim retrofitYAdequateOK As Boolean = ((lEvaluationStatusY And EvaluationStatusEnum.RetrofitPerformanceAdequate) > 0)
            If existingXOK AndAlso existingYOK Then
                MainForm.lblBuildingStatus.Text &= " Existing performance adequate."
            ElseIf (lEvaluationStatusX And EvaluationStatusEnum.ExistingTooStrong) > 0 Then
                MainForm.lblBuildingStatus.Text &= " Existing is too strong in X-direction; performance cannot be estimated."
            ElseIf (lEvaluationStatusY And EvaluationStatusEnum.ExistingTooStrong) > 0 Then
                MainForm.lblBuildingStatus.Text &= " Existing is too strong in Y-direction; performance cannot be estimated."
            Else
                MainForm.lblBuildingStatus.Text &= " Existing performance inadequate."
            End If
            ' Retrofit cases in order: retrofit in both directions, in X only, in neither, in Y
            ' only.
            If retrofitXOK AndAlso retrofitYOK Then
                If retrofitXAdequateOK AndAlso retrofitYAdequateOK Then
                    MainForm.lblBuildingStatus.Text &= " Specified retrofit ADEQUATE in both directions."
                ElseIf retrofitXAdequateOK AndAlso Not retrofitYAdequateOK Then
                    If (lEvaluationStatusY And EvaluationStatusEnum.EccentricityTooLarge) <> 0 Then
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit POSSIBLY ADEQUATE in the Y direction."
                    Else
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in the Y direction."
                    End If
                ElseIf Not retrofitXAdequateOK AndAlso Not retrofitYAdequateOK Then
                    MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in both directions."
                ElseIf Not retrofitXAdequateOK Then
                    If retrofitYAdequateOK Then
                        If (lEvaluationStatusX And EvaluationStatusEnum.EccentricityTooLarge) <> 0 Then
                            MainForm.lblBuildingStatus.Text &= " Specified retrofit POSSIBLY ADEQUATE in the X direction."
                        Else
                            MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in the X direction."
                        End If
                    End If
                End If
            ElseIf retrofitXOK AndAlso Not retrofitYOK Then
                ' With a retrofit only in X, an adequate existing Y lets the X result stand alone;
                ' if existing Y is not adequate, an adequate X retrofit is reported as no Y
                ' retrofit, and otherwise both directions are inadequate.
                If existingYOK Then
                    If retrofitXAdequateOK Then
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit ADEQUATE in the X direction."
                    ElseIf (lEvaluationStatusX And EvaluationStatusEnum.EccentricityTooLarge) <> 0 Then
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit POSSIBLY ADEQUATE in the X direction."
                    Else
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in the X direction."
                    End If
                ElseIf retrofitXAdequateOK Then
                    MainForm.lblBuildingStatus.Text &= " No retrofit specified in the Y direction."
                Else
                    MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in both directions."
                End If
            ElseIf Not retrofitXOK AndAlso Not retrofitYOK Then
                MainForm.lblBuildingStatus.Text &= " No retrofit modeled."
            ElseIf Not retrofitXOK Then
                ' Mirror of the X-only case with the directions swapped.
                If retrofitYOK Then
                    If existingXOK Then
                        If retrofitYAdequateOK Then
                            MainForm.lblBuildingStatus.Text &= " Specified retrofit ADEQUATE in the Y direction."
                        ElseIf (lEvaluationStatusY And EvaluationStatusEnum.EccentricityTooLarge) <> 0 Then
                            MainForm.lblBuildingStatus.Text &= " Specified retrofit POSSIBLY ADEQUATE in the Y direction."
                        Else
                            MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in the Y direction."
                        End If
                    ElseIf retrofitYAdequateOK Then
                        MainForm.lblBuildingStatus.Text &= " No retrofit specified in the X direction."
                    Else
                        MainForm.lblBuildingStatus.Text &= " Specified retrofit INADEQUATE in both directions."
                    End If
                End If
            End If
        Else
            MainForm.lblBuildingStatus.Text &= " (click here for details)"
        End If

        MainForm.ToolStrip.Refresh()
        ' The 3D view is enabled only with a valid analysis; the analyze button stays disabled
        ' until UpdateStatusLocal enables it again after the next change.
        MainForm.bView3.Enabled = lIsAnalysisValid
        MainForm.bAnalyze.Enabled = False
        MainForm.StatusStrip.EndProgress()
        CadPanel.Regen()

        RaiseEvent Analyzed(Me, New EventArgs)

    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region 'Public subroutines

#Region "Event handling"

    ''' <summary>
    ''' Keeps each level's shearwall list and outline in step with entities added to or removed from
    ''' the CAD drawing by the user.
    ''' </summary>
    Private Sub CadPanel_EntityListChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
        ' Changes made while the document is open for edit, such as those inside NumberOfLevels,
        ' are left alone because that code maintains the level lists itself.
        If IsOpenForEdit Then Return
        ignoreEntityListChanged = True
        If e.ListChangedType <> MainClassLibrary.ListChangedType.Reset Then
            Dim slev As LevelBase = ActiveLevel
            If slev IsNot Nothing Then
                Dim sw As eShearwall, lev As eLevel, ces As eEntity
                Dim shearwallList As New MainClassLibrary.UniqueList(Of eShearwall)
                If e.ListChangedType = MainClassLibrary.ListChangedType.AddItems Then
                    ' An added shearwall must belong to the active level and must not be in its
                    ' list yet, otherwise this throws; each one gets the levels above as gravity
                    ' levels. Shearwalls go into one AddRange at the end.
                    For index As Integer = 0 To e.ItemsAddedOrRemoved.Count - 1
                        ces = CType(e.ItemsAddedOrRemoved(index), eEntity)
                        If ces.GetType Is GetType(eShearwall) Then
                            sw = CType(ces, eShearwall)
                            If slev.Shearwalls.Contains(sw) OrElse sw.Level IsNot slev Then Throw New Exception
                            sw.GravityLevels = slev.LevelsAbove
                            shearwallList.Add(sw)
                        ElseIf ces.GetType Is GetType(eLevel) Then
                            slev.CadShape = CType(ces, eLevel)
                        Else
                            ces.EntityUIState = slev.EntityUIState
                        End If
                    Next
                    slev.Shearwalls.AddRange(shearwallList)
                ElseIf e.ListChangedType = MainClassLibrary.ListChangedType.RemoveItems Then
                    ' Removed shearwalls are collected and dropped from the active level's list; a
                    ' removed outline must belong to the active level and clears its shape.
                    For index As Integer = 0 To e.ItemsAddedOrRemoved.Count - 1
                        ces = CType(e.ItemsAddedOrRemoved(index), eEntity)
                        If ces.GetType Is GetType(eShearwall) Then
                            sw = CType(ces, eShearwall)
                            shearwallList.Add(sw)
                        ElseIf ces.GetType Is GetType(eLevel) Then
                            lev = CType(ces, eLevel)
                            If lev.Level IsNot slev Then Throw New Exception
                            slev.CadShape = Nothing
                        End If
                    Next
                    slev.Shearwalls.RemoveRange(shearwallList)
                End If
                ignoreEntityListChanged = False
            End If
        End If
        ' Every change that gets this far, including a Reset, records a document change and so a
        ' status update.
        OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "<?>"))
    End Sub

    Private Sub CadPanel_AnnoScaleChanged(ByVal sender As Object, ByVal e As TormeVex.AnnotationScaleChangedEventArgs)
        OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "AnnotationScale"))
    End Sub

    Private Sub CadPanel_DictionaryClosed(ByVal sender As Object, ByVal e As TormeVex.CadPanel.DictionaryClosedEventArgs)
        OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, e.Dictionary.Name))
    End Sub

    ''' <summary>
    ''' Filters entities pasted from the clipboard before they enter the drawing, according to
    ''' whether a level is active.
    ''' </summary>
    Private Sub CadPanel_ReadingFromClipboard(ByVal sender As Object, ByVal e As TormeVex.CadPanel.ClipboardReadEventArgs)
        Dim index As Integer
        Dim slev As LevelBase = ActiveLevel
        ' With no active level, pasted level outlines are turned into plain closed polylines and
        ' pasted shearwalls are dropped; anything else goes on the default UI state.
        If slev Is Nothing Then
            Dim lev As eLevel, ces As eEntity
            While index < e.EntitiesRead.Count
                ces = e.EntitiesRead.Item(index)
                If ces.GetType Is GetType(eLevel) Then
                    lev = CType(ces, eLevel)
                    'Put the level reference line into a closed polyline.
                    Dim pl As New ePolyline(lCadPanel.CurrentEntityList)
                    pl.Open()
                    pl.AddPointRange(lev.Points)
                    pl.AddPoint(lev.Item(0).Clone)
                    pl.Close("")
                    ' After RemoveAt the next item slides into the same index, so index is not
                    ' advanced on this path.
                    e.EntitiesRead.RemoveAt(index)
                    e.EntitiesRead.Add(pl, False)
                ElseIf ces.GetType Is GetType(eShearwall) Then
                    e.EntitiesRead.RemoveAt(index)
                Else
                    ces.EntityUIState = lCadPanel.EntityUIStateDictionary.DefaultItem
                    index += 1
                End If
            End While
        Else
            While index < e.EntitiesRead.Count
                Dim ces As eEntity = e.EntitiesRead.Item(index)
                If ces.GetType Is GetType(eLevel) Then
                    ' A pasted outline is dropped when the active level is the ground level or
                    ' already has an outline, so each level keeps at most one outline.
                    If slev.LevelType = LevelTypeEnum.Bottom OrElse slev.CadShape IsNot Nothing Then
                        e.EntitiesRead.RemoveAt(index)
                        Continue While
                    End If
                ElseIf ces.GetType Is GetType(eShearwall) AndAlso slev.LevelType = LevelTypeEnum.Top Then
                    e.EntitiesRead.RemoveAt(index)
                    Continue While
                End If
                ces.EntityUIState = slev.EntityUIState
                index += 1
            End While
        End If
    End Sub

    Private Sub CadPanel_RequestPageSettings(ByVal sender As Object, ByVal e As TormeVex.Layout.PageSettingsRequestEventArgs)
        e.PrintPageEventArgs = MainForm.PrintDocument.PrintPageEventArgs
        e.TitleMargin = DocumentForm.titleMargin
    End Sub

    Private Sub CadPanel_RequestToResolveRelativePath(ByVal sender As Object, ByVal e As MainClassLibrary.IO1.RelativePathRequestEventArgs)
        If Me.IsFromFile Then
            Dim dir As String = Path.GetDirectoryName(Me.Name)
            ' For a document opened from file, Name holds its path, and a leading ".\" in a
            ' relative path is replaced by that file's folder; unsaved documents leave the path
            ' unresolved.
            e.ResolvedPath = e.RelativePath.Replace(".\", dir & "\")
            e.IsResolved = True
        Else
            e.IsResolved = False
        End If
    End Sub

    Private Sub fProject_NameValidated(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs) Handles Me.NameValidated
        Me.Text = Name
    End Sub

    Public Function GetNumberOfLevelsAbove(ByVal lev As LevelBase) As Integer
        ' Counts levels above the given one: with 4 levels, level index 2 has 2 above; Nothing
        ' gives all levels except one.
        If lev Is Nothing Then Return Levels.Count - 1 Else Return Levels.Count - lev.Index
    End Function

    ''' <summary>
    ''' Recomputes the torsional rotation table when the building's plan size changes by more than
    ''' 10%.
    ''' </summary>
    Private Sub Level_ShapeChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        ' The plan dimension is the largest outline width or height over all levels, never less
        ' than 200.
        Dim TranslationDimension As Double = 200
        For Each lev As LevelBase In lLevels
            If lev.CadShape IsNot Nothing Then
                TranslationDimension = Math1.Max(lev.CadShape.BoundingBox.Width, lev.CadShape.BoundingBox.Height, TranslationDimension)
            End If
        Next

        '10% deadband on translation dimension
        If TranslationDimension > 1.1 * lTorsionalRotationDimension OrElse TranslationDimension < 0.9 * lTorsionalRotationDimension Then
            'Torsional rotations
            Dim deflectedValues() As Double = Math1.GetNumberRange(0, 1, 10)
            lTorsionalRotationDimension = TranslationDimension
            ' Example: ground story height 120 and dimension 400 give chord = 0.06 * 120 / 400 =
            ' 0.018, and each rotation is the matching value from GetNumberRange(0, 1, 10) times
            ' 0.018.
            Dim chord As Double = 0.06 * lGroundLevel.StoryHeight / lTorsionalRotationDimension
            Dim index As Integer
            For index = 0 To 9
                'TORSIONAL ROTATIONS ARE EQUAL TO GLOBAL DEFLECTIONS DIVIDED BY DIMENSIONS (RADIANS - SMALL ANGLE):
                lTorsionalBackboneRotations(index) = deflectedValues(index) * chord
            Next
            RaiseEvent TorsionalRotationsChanged(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Any level weight change recomputes every level's weight above with the same top-down sum
    ''' NumberOfLevels uses, then refreshes each level's status.
    ''' </summary>
    Private Sub Level_WeightChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim tw As Double
        Dim level As LevelBase
        For index As Integer = lLevels.Count - 1 To 0 Step -1
            level = lLevels.Item(index)
            level.WeightAbove = tw
            tw += level.Weight
        Next
        For Each level In lLevels
            level.UpdateStatus()
        Next
    End Sub

#End Region 'Event handling

#Region "Methods"

    Public Sub New(ByVal f As MainForm)
        MyBase.New(f)

        Me.InitializeComponent()

        ' Redraw stays suspended until OnLoad resumes it, so the form does not paint while it is
        ' built.
        MainClassLibrary.ControlExtensions.SuspendRedraw(Me)
        ' The whole setup, including the first three levels, runs inside one edit session that
        ' EndEdit closes below.
        Me.BeginEdit()

        lCadPanel = New CadPanel(Me)
        lCadPanel.BorderStyle = BorderStyle.None
        lCadPanel.CurrentLayout.AnnotationScale = 100
        lCadPanel.Size = New Drawing.Size(100, 100)
        lCadPanel.Location = New Drawing.Point(0, 20)
        lCadPanel.Anchor = CType(AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right + AnchorStyles.Top, AnchorStyles)
        ' A random name gives each document's CAD panel a unique name.
        lCadPanel.Name = "CadPanel_" & Path.GetFileNameWithoutExtension(Path.GetRandomFileName)

        'Register entity classes
        Dim clLevel As New eLevel.cLevel(lCadPanel)
        lCadPanel.RegisterEntityClass(clLevel)
        Dim clShearwall As New eShearwall.cShearwall(lCadPanel)
        lCadPanel.RegisterEntityClass(clShearwall)

        'Register command classes
        Dim TL As New tLevel(CadPanel)
        lCadPanel.RegisterCommand(TL)
        Dim TS As New tShearwall(CadPanel)
        lCadPanel.RegisterCommand(TS)

        'Register commands
        lCadPanel.RegisterDefaultCommands()

        'Install text styles for entity classes
        lCadPanel.TextStyleDictionary.Open()
        ' Text styles are added first and then looked up by name to associate them with the two
        ' entity classes.
        lCadPanel.TextStyleDictionary.AddDefaultItem(New TormeVex.TextStyle(lCadPanel.TextStyleDictionary, "Level labels", "Arial", 0.1F, FontStyle.Regular))
        lCadPanel.TextStyleDictionary.AddDefaultItem(New TormeVex.TextStyle(lCadPanel.TextStyleDictionary, "Shearwall labels", "Arial", 0.1F, FontStyle.Regular))
        lCadPanel.TextStyleDictionary.Close()

        'Associate text styles with entity classes
        clLevel.textStyle = lCadPanel.TextStyleDictionary("Level labels")
        clShearwall.textStyle = lCadPanel.TextStyleDictionary("Shearwall labels")

        'Install layers
        lCadPanel.LayerDictionary.Open()
        Dim l As TormeVex.Layer
        ' Two layers: red for the ground story and green for upper stories; UpdateFileToVersion1_3
        ' maps old files onto these names.
        l = New TormeVex.Layer(lCadPanel.LayerDictionary, "Ground Story", Drawing.Color.Red)
        lCadPanel.LayerDictionary.Add(l)
        l = New TormeVex.Layer(lCadPanel.LayerDictionary, "Upper Stories", Drawing.Color.Green)
        lCadPanel.LayerDictionary.Add(l)
        lCadPanel.LayerDictionary.Close()

        'Set the page preferences
        lCadPanel.CurrentLayout.SetPrintSettings(MainForm.PrintDocument, DocumentForm.titleMargin)
        AddHandler lLevels.ListChanged1, AddressOf Me.Dictionary_Changed
        ' Sheathing assemblies get a second handler that keeps ActiveAssembly pointing at a member
        ' of the dictionary.
        AddHandler lSheathingAssemblies.ListChanged1, AddressOf Me.Dictionary_Changed
        AddHandler lSheathingAssemblies.ListChanged1, AddressOf ShearthingAssemblies_ListChanged
        AddHandler lSheathingLayers.ListChanged1, AddressOf Me.Dictionary_Changed

        AddHandler lCadPanel.CurrentEntityList.AnnotationScaleChanged, AddressOf CadPanel_AnnoScaleChanged
        AddHandler lCadPanel.DictionaryClosed, AddressOf CadPanel_DictionaryClosed
        AddHandler lCadPanel.CurrentEntityList.ListChanged, AddressOf CadPanel_EntityListChanged
        AddHandler lCadPanel.ReadingFromClipboard, AddressOf CadPanel_ReadingFromClipboard
        AddHandler lCadPanel.RequestPageSettings, AddressOf CadPanel_RequestPageSettings
        AddHandler lCadPanel.RequestToResolveRelativePath, AddressOf CadPanel_RequestToResolveRelativePath

        SheathingLayer.ReadLayerDictionary(Me)

        'Initialize database objects; create ground level
        ReDim lTorsionalBackboneRotations(9)
        NumberOfLevels = 3

        Dim uc As BaseControl
        For Each uc In New BaseControl() {ucLevels, ucGeneral, ucSheathingAssemblies, ucSummary}
            uc.Dock = DockStyle.Fill
        Next

        Me.ShowControl(ControlTypeEnum.GeneralProperties)

        'Read spectral capacity data
        ReadSpectralCapacityData()

        'Set the status
        UpdateStatus()
        'Set the flag for updating the status on change to true.
        UpdateStatusOnChange = True
        'End the edit
        Me.EndEdit("")
        'Set the file updated flag to true so the file won't be saved as would be the case if
        'UpdateStatus were to set lFileUdated = True.
        FileUpdated = True
    End Sub

    ''' <summary>
    ''' Classifies each direction in two stages: the existing ground story (too strong, adequate or
    ''' not adequate), then, when a retrofit is modelled, the retrofitted strength, eccentricity and
    ''' spectral capacity. Results are stored as flags and reason texts on the document.
    ''' </summary>
    Private Shared Sub EvaluateRetrofit(ByVal b As DocumentForm)
        Const fmt2 As String = "0.000"
        Const fmt1 As String = "0.0"

        Dim imod As BackboneTypeEnum, jmod As BackboneTypeEnum
        Dim evrXmod As EvaluationSet = b.lEvaluationSetAfterRetrofit
        Dim evrX As EvaluationSet = b.lEvaluationSetBeforeRetrofit
        Dim jmodIsUpper As Integer
        Dim strCapactiy As Double
        Dim strCapacityMin As Double
        Dim strCapactiyMod As Double
        Dim mceAcceleration As Double = b.ShortPeriodMCEAcceleration
        Dim strExistingGround As Double
        Dim strRetrofitGround As Double
        For Each imod In {BackboneTypeEnum.X, BackboneTypeEnum.Y}
            'Set the evaluation status of basics
            b(imod) = EvaluationStatusEnum.None

            'Calculate the spectral capacity with the OSL coefficients
            strCapacityMin = evrX.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL)
            ' Capacities: strCapacityMin is the before-retrofit Pxx capacity, strCapactiy the
            ' after-retrofit Pxx capacity, strCapactiyMod the after-retrofit median capacity, all
            ' at OSL.
            strCapactiy = evrXmod.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL)
            strCapactiyMod = evrXmod.MedianSpectralCapacity(imod, DriftCriteriaEnum.OSL)
            ' The direction value is used as an offset into GetStrength: imod + 1 gives the
            ' existing ground strength and imod + 2 the retrofitted strength.
            strRetrofitGround = b.lGroundLevel.GetStrength(imod + 2)
            strExistingGround = b.lGroundLevel.GetStrength(imod + 1)

            b.MaxGroundStrength(imod) = GetMaxGroundStrength(b, imod)
            b.MinEstimatedGroundStrength(imod) = GetMinEstimatedGroundStrength(b, imod)
            ' Example: with a maximum of 100 kips, an estimated minimum of 80 gives a minimum of
            ' 80, while an estimated minimum of 95 gives 90.
            b.MinGroundStrength(imod) = Math.Min(b.MaxGroundStrength(imod) * 0.9, b.MinEstimatedGroundStrength(imod))

            ' Example: maximum 100 kips and existing ground strength 115 kips; 115 >= 110, so the
            ' existing story is too strong and needs other measures.
            If strExistingGround >= 1.1 * b.MaxGroundStrength(imod) Then
                'Ground floor retrofit > 1.1 \rho Vr \ge Vmax. Other retrofit measures must be specified.
                b(imod) = EvaluationStatusEnum.ExistingTooStrong Or EvaluationStatusEnum.ExistingPerformanceNotAdequate Or EvaluationStatusEnum.OtherMeasuresRequired
                b.RetrofitReason(imod) = "Maximum allowed retrofitted ground floor strength (existing + new)" & vbLf & _
                                         "would be " & b.MaxGroundStrength(imod).ToString(fmt1) & " kips. Original condition has ground-story strength" & vbLf & _
                                         "which is greater than that." & vbLf & vbLf
            ElseIf strCapacityMin >= mceAcceleration Then
                'Ground floor retrofit < 1.1 * rho Vr
                b(imod) = b(imod) + EvaluationStatusEnum.ExistingPerformanceAdequate
                b.RetrofitReason(imod) = "Existing performance is adequate."
            Else
                'Ground floor retrofit < 1.1 * rho Vr
                b(imod) = b(imod) + EvaluationStatusEnum.ExistingPerformanceNotAdequate
                b.RetrofitReason(imod) = "Existing spectral capacity, Sc: " & b.lPOEMode.ToString & ", OSL ( = " & strCapacityMin.ToString(fmt2) & ") < Sd ( = " & _
                                         mceAcceleration.ToString(fmt2) & ")" & vbLf

            End If

            ' jmod is the other direction, and jmodIsUpper (1 for X, 0 for Y) selects the
            ' eccentricity entry checked for this direction.
            If imod = BackboneTypeEnum.X Then jmod = BackboneTypeEnum.Y : jmodIsUpper = 1 Else jmodIsUpper = 0 : jmod = BackboneTypeEnum.X

            '1.   Existing bottom story stronger than the required retrofit.
            If (b(imod) And EvaluationStatusEnum.ExistingTooStrong) > 0 AndAlso b.HasRetrofit(imod) Then
                b(imod) = b(imod) Or EvaluationStatusEnum.OtherMeasuresRequired Or EvaluationStatusEnum.NotEvaluated
                b.RetrofitInadequteReason(imod) = "Existing bottom story too strong; retrofit not evaluated."
            ElseIf (b(imod) And EvaluationStatusEnum.ExistingTooStrong) <> 0 Then
                b.RetrofitInadequteReason(imod) = "Existing bottom story too strong."
            ElseIf b.HasRetrofit(imod) Then
                '2.   Retrofitted bottom-story strength < 1.0 * rho * Vr AND retrofitted spectral capacity (OSL) less than S\downs
                If strRetrofitGround < 0.99 * b.MinGroundStrength(imod) AndAlso strCapactiy < mceAcceleration Then
                    b(imod) += EvaluationStatusEnum.RetrofitPerformanceNotAdequate
                    b.RetrofitInadequteReason(imod) = "Total ground story strength after retrofit is currently " & _
                                                       strRetrofitGround.ToString("0.0") & " kips, which " & vbLf & _
                                                       "is less than the acceptable range."
                    '3.   Retrofitted bottom-story strength > 1.1 * Vr,max
                ElseIf strRetrofitGround > 1.1 * b.MaxGroundStrength(imod) Then
                    b(imod) += EvaluationStatusEnum.RetrofitTooStrong
                    b.RetrofitInadequteReason(imod) = "Total ground story strength after retrofit is currently " & _
                                                       Units.GetFormattedString(strRetrofitGround, "kips", fmt1) & vbLf & _
                                                       "which is greater than the acceptable range."

                ElseIf (evrXmod.EccentricityAbs(jmodIsUpper) > b.lGroundLevel.EccentricityMax(jmodIsUpper)) Then
                    b(imod) += EvaluationStatusEnum.EccentricityTooLarge Or EvaluationStatusEnum.RetrofitPerformanceNeedsJudgement
                    b.RetrofitInadequteReason(imod) = "Eccentricity of retrofitted ground-story in direction " & jmod.ToString & _
                                                      " is currently " & Units.GetFormattedString(evrXmod.EccentricityAbs(jmodIsUpper), "in", "0'-0 0/0""") & vbLf & _
                                                      "which is greater than the maximum allowed ( = " & _
                                                      Units.GetFormattedString(b.lGroundLevel.EccentricityMax(jmodIsUpper), "in", "0'-0 0/0""") & _
                                                      "). This is allowed by the Guidelines " & vbLf & _
                                                      "if the retrofit elements are placed near to the perimiter so as to minimize torsion, " & vbLf & _
                                                      "within 5% of the appropriate building dimension."

                Else
                    ' Strength is in range; performance is adequate if the Pxx capacity reaches
                    ' Sd, still adequate if only the median capacity reaches it, and otherwise
                    ' other measures may be required.
                    b(imod) += EvaluationStatusEnum.RetrofitInStrengthRange Or EvaluationStatusEnum.RetrofitPerformanceNeedsJudgement
                    If strCapactiy >= mceAcceleration Then
                        '5.a Retrofitted bottom-story strength between 1\rho Vr and 1.1\rho Vr AND  Retrofitted spectral capacity (OSL)  greater than than S\downs
                        b(imod) += EvaluationStatusEnum.RetrofitPerformanceAdequate
                        b.RetrofitInadequteReason(imod) = ""
                    ElseIf strCapactiyMod >= mceAcceleration Then
                        '5.b Retrofitted bottom-story strength between 1\rho Vr and 1.1\rho Vr AND  Median retrofitted spectral capacity (Sm, OSL) not less than S\downs
                        b(imod) += EvaluationStatusEnum.RetrofitPerformanceAdequate Or EvaluationStatusEnum.RetrofitPerformanceBtwnPOEAndMedian
                        b.RetrofitInadequteReason(imod) = "POE of retrofitted structure ( = " & Math1.Format(evrXmod.POE(imod, DriftCriteriaEnum.OSL)) & ") is between the median ( = P50) and" & vbLf & _
                                                          "the specified POE ( = " & b.lPOEMode.ToString & "). This is allowed by the Guidelines."
                    Else
                        '5.c Retrofitted bottom-story strength between 1\rho Vr and 1.1\rho Vr AND  Estimated retrofitted spectral capacity (Sm, OSL) less than than S\downs
                        b(imod) += EvaluationStatusEnum.OtherMeasuresRequired
                        b.RetrofitInadequteReason(imod) = "OTHER RETROFIT MEASURES MAY BE REQUIRED:" & vbLf & _
                                                          "Ground-story strength is within required range, but the median spectral" & vbLf & _
                                                          "capacity, Sm, OSL ( = " & strCapactiyMod.ToString(fmt2) & ") < Sd ( = " & mceAcceleration.ToString(fmt2) & ")" & vbLf
                    End If

                End If

            ElseIf b(imod) = EvaluationStatusEnum.ExistingPerformanceNotAdequate Then
                b.RetrofitInadequteReason(imod) = "No retrofit modeled."
            ElseIf b(imod) = EvaluationStatusEnum.ExistingPerformanceAdequate Then
                b.RetrofitInadequteReason(imod) = ""
            Else
                Throw New Exception("Not considered: " & b(imod).ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Example: Au = 2 and controlling upper-story strength V2 = 100 kips give (0.11 * 2 + 1.22) *
    ''' 100 = 144 kips.
    ''' </summary>
    Private Shared Function GetMaxGroundStrength(ByVal b As DocumentForm, ByVal direction As BackboneTypeEnum) As Double
        Dim evX As EvaluationSet = b.lEvaluationSetBeforeRetrofit
        Dim V2 As Double = evX.ControllingUpperLevel(direction).GetStrength(direction + 1)
        Dim Au As Double = evX.UpperStrengthRatioAu(direction)

        Return (0.11 * Au + 1.22) * V2
    End Function

    ''' <summary>
    ''' Uses the after-retrofit set when this direction has a retrofit, otherwise the
    ''' before-retrofit set.
    ''' </summary>
    Private Shared Function GetMinEstimatedGroundStrength(ByVal b As DocumentForm, ByVal direction As BackboneTypeEnum) As Double

        Dim evX As EvaluationSet
        If b.HasRetrofit(direction) Then
            evX = b.lEvaluationSetAfterRetrofit
        Else
            evX = b.lEvaluationSetBeforeRetrofit
        End If

        Dim V2 As Double = evX.ControllingUpperLevel(direction).GetStrength(direction + 1)
        Dim Cd As Double = evX.DegradationRatioCd(direction)
        Dim Au As Double = evX.UpperStrengthRatioAu(direction)
        Dim Qs As Double = evX.StoryHeightAdjustmentFactorQs
        Dim Ct As Double = evX.TorsionRatioCt

        Dim Sd As Double = b.ShortPeriodMCEAcceleration
        Dim gammanu As Double = b.lSpectralCoefficients(SpectralCoefficientEnum.gammaU Or SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne)
        Dim alphanu As Double = b.lSpectralCoefficients(SpectralCoefficientEnum.alphaU Or SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne)
        Dim alphanw As Double = b.lSpectralCoefficients(SpectralCoefficientEnum.alphaW Or SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne)
        Dim P20Factor As Double = b.lPOEFactors(POEEnum.OD + b.lPOEMode)
        ' First factor pair uses the Cd = 1 coefficients with the OD POE factor; the second pair,
        ' below, uses the general coefficients with the OSL POE factor, the same split as
        ' GetSpectralCapacity.
        Dim SwNFactor As Double = Math.Pow(Au, gammanu) * P20Factor * Qs * (1 - 0.5 * Ct) * alphanw
        Dim SuNFactor As Double = Math.Pow(Au, gammanu) * P20Factor * Qs * (1 - 0.5 * Ct) * alphanu

        gammanu = b.lSpectralCoefficients(SpectralCoefficientEnum.gammaU Or SpectralCoefficientEnum.OSL)
        alphanu = b.lSpectralCoefficients(SpectralCoefficientEnum.alphaU Or SpectralCoefficientEnum.OSL)
        alphanw = b.lSpectralCoefficients(SpectralCoefficientEnum.alphaW Or SpectralCoefficientEnum.OSL)
        P20Factor = b.lPOEFactors(POEEnum.OSL + b.lPOEMode)

        Dim Swf As Double = Math.Pow(Au, gammanu) * P20Factor * Qs * (1 - 0.5 * Ct) * alphanw
        Dim Suf As Double = Math.Pow(Au, gammanu) * P20Factor * Qs * (1 - 0.5 * Ct) * alphanu

        ' Solves the Cd^3 blend of GetSpectralCapacity (OSL, with 1 - 0.5Ct left unclamped) for
        ' the Aw at which capacity equals Sd, then multiplies by V2. With Cd = 1 it reduces to (Sd
        ' - SuN) / SwN * V2; Sd 1, SuN 0.4, SwN 0.5, V2 100 give 120 kips.
        Return (Sd + Suf * (Cd ^ 3 - 1) - SuNFactor * Cd ^ 3) / _
                (SwNFactor * Cd ^ 3 - Swf * (Cd ^ 3 - 1)) * V2
    End Function

#End Region 'Methods

#Region "Private methods; 'system' calls"

    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        ' Status is refreshed every time the document window is activated.
        UpdateStatus()
        MyBase.OnActivated(e)
    End Sub

    Protected Overrides Sub OnChanged(ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        If e.ChangedObject Is Me Then
            Select Case e.ChangedPropertyName
                Case "IncludeInReport", "LayoutDictionary", "AnnotationScale"
                    ' Report selection, layout and annotation scale changes still mark the
                    ' document changed, but do not trigger a status update or an auto-analysis,
                    ' and leave the status (which the base clears) as it was.
                    Dim s As Boolean = lUpdateStatusOnChange, v As Boolean = lIsValid
                    If s Then lUpdateStatusOnChange = False
                    MyBase.OnChanged(e)
                    If s Then lUpdateStatusOnChange = True
                    lIsValid = v
                Case Else
                    MyBase.OnChanged(e)
            End Select
        Else
            MyBase.OnChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Only passes the close notification to the base class.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Resumes the redraw suspended in the constructor, after the base load has run.
        MyBase.OnLoad(e)
        MainClassLibrary.ControlExtensions.ResumeRedraw(Me, False)
    End Sub

    Private Sub ShearthingAssemblies_ListChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
        ' Removing the active assembly clears the selection; adding assemblies while none is
        ' selected selects the first one.
        If e.ListChangedType = MainClassLibrary.ListChangedType.RemoveItems AndAlso ActiveAssembly IsNot Nothing AndAlso e.ItemsAddedOrRemoved.Contains(lActiveAssembly) Then
            ActiveAssembly = Nothing
        End If
        If e.ListChangedType = MainClassLibrary.ListChangedType.AddItems AndAlso ActiveAssembly Is Nothing Then
            ActiveAssembly = lSheathingAssemblies(0)
        End If
    End Sub

    Friend Sub ShowControl(ByVal controlType As ControlTypeEnum)
        ' Showing the type already shown does nothing, which is why ReadSpecialData resets
        ' lActiveControlType to None before calling this.
        If lActiveControlType = controlType Then Return
        If lVisibleUC IsNot Nothing Then Controls.Remove(lVisibleUC)
        ' For a type outside these four cases, lVisibleUC keeps the control just removed and it is
        ' added back.
        Select Case controlType
            Case ControlTypeEnum.Levels : lVisibleUC = ucLevels
            Case ControlTypeEnum.GeneralProperties : lVisibleUC = ucGeneral
            Case ControlTypeEnum.SheathingAssemblies : lVisibleUC = ucSheathingAssemblies
            Case ControlTypeEnum.Summary : lVisibleUC = ucSummary
        End Select
        If lVisibleUC IsNot Nothing Then Controls.Add(lVisibleUC)
        lActiveControlType = controlType
        RaiseEvent ActiveControlTypeChanged(Me, New EventArgs)
    End Sub

#End Region ' Private methods; 'system' calls

#Region "Methods updating the status and log files"

    ''' <summary>
    ''' Validates layers, assemblies and levels, sets Status and lIsValid, and either runs Analyze
    ''' (auto-analyze on) or updates the label and buttons itself.
    ''' </summary>
    Protected Overrides Sub UpdateStatusLocal()
        Dim retval As Boolean = True
        ' Any status update invalidates the previous analysis until Analyze runs again.
        lIsAnalysisValid = False
        MainForm.StatusStrip.StartProgress("Updating status...", 5, "", Nothing)

        If Not SheathingLayers.ValidateMembers(False, True, False, Nothing) Then ValidationLog &= "Sheathing layer(s) invalid." : retval = False
        MainForm.StatusStrip.Increase(1)

        If Not SheathingAssemblies.ValidateMembers(True, True, False, Nothing) Then MainClassLibrary.ApplicationFramework.ComponentBase.AddLogLine(Me, "Sheathing assemblies invalid.") : retval = False

        ' Fewer than three levels is reported without validating the levels themselves.
        If lLevels.Count < 3 Then
            MainClassLibrary.ApplicationFramework.ComponentBase.AddLogLine(Me, "Not enough levels; must have at least three." & vbLf) : retval = False
        ElseIf Not lLevels.ValidateMembers(True, False, False, Nothing) Then
            MainClassLibrary.ApplicationFramework.ComponentBase.AddLogLine(Me, "Level(s) invalid.") : retval = False
        End If

        MainForm.StatusStrip.Increase(1)

        If retval Then
            Status = "OK"
            lIsValid = True
            ' With auto-analyze checked, Analyze writes the label, log and buttons itself, so this
            ' method returns without doing that here.
            If MainForm.bAutoAnalyze.Checked Then
                Analyze()
                Return
            End If
        Else
            Status = "Invalid"
            lIsValid = False
        End If
        ValidationLog = "Input status: " & Status & vbLf & vbLf & ValidationLog
        MainForm.lblBuildingStatus.Text = "Input status: " & Status
        If Not IsValid Then MainForm.lblBuildingStatus.Text &= " (click here for details)"

        MainForm.ToolStrip.Refresh()
        ' No analysis is valid at this point, so the 3D view is disabled; analyze is enabled only
        ' for valid input.
        MainForm.bView3.Enabled = False
        MainForm.bAnalyze.Enabled = IsValid
        MainForm.StatusStrip.EndProgress()

    End Sub

#End Region ' Methods updating the status and log files

#Region "Methods reading and writing the file"

    Public Overrides ReadOnly Property IOPropertyNames() As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property

    ''' <summary>
    ''' Loads the CAD drawing, then the tables, then rebuilds the entity list from the tables and
    ''' resets the view state.
    ''' </summary>
    Protected Overrides Sub ReadSpecialData(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal ss As MainClassLibrary.SplashScreen)
        Dim ln As String = ""
        Dim eq As String = ""
        Dim v As String = ""
        Dim type As String = ""
        Dim lev As LevelBase
        ' Levels are opened for the whole read and closed again after their outlines are
        ' collected.
        For Each lev In lLevels
            lev.Open()
        Next

        ss.NumberOfIncrements = 4
        ss.Increase("Reading reference geometry...", 1)
        TormeVex.CadPanel.Read(lCadPanel, sr, ln, type)
        ' Read errors come back in type and are shown in a dialog, and reading continues.
        If type <> "" Then MainClassLibrary.LogForm.ShowDialog(Me, "Errors occurred opening the file", type, MessageBoxIcon.Exclamation)
        Me.CadPanel.Open()

        'Read tables
        ss.Increase("Reading tables...", 1)
        lCadPanel.CurrentEntityList.Open()
        MainClassLibrary.IO1.ReadUntilTag(sr, "<<Begin Tables")
        ln = MainClassLibrary.IO1.ReadBlankLines(sr)
        ' Each line between the table markers has the form "name = value"; the value names the
        ' table to read into this document.
        While ln <> ">>End Tables"
            MainClassLibrary.Reflection.ParseAssignmentString(ln, eq, v)
            MainClassLibrary.ApplicationFramework.ComponentBase.ReadTable(sr, Me, v, True)
            ln = MainClassLibrary.IO1.ReadBlankLines(sr)
        End While

        ' Level and shearwall entities are not written with the drawing, so shearwalls read into
        ' the level tables are added back to the entity list here.
        For Each lev In Levels
            CadPanel.CurrentEntityList.AddRange(lev.Shearwalls.ToArray)
        Next
        lCadPanel.CurrentEntityList.Close()

        ActiveLevel = lGroundLevel

        If lSheathingAssemblies.Count > 0 Then ActiveAssembly = lSheathingAssemblies(0)

        'Move level reference lines to front. 
        Dim shapeEntities As New MainClassLibrary.List(Of eEntity)
        For Each lev In lLevels
            shapeEntities.Add(lev.CadShape, False)
            lev.Close("")
        Next
        ' Level outlines are brought to the front of the entity list.
        TormeVex.EntityList.BringToFront(CadPanel.CurrentEntityList, shapeEntities)

        Me.CadPanel.Close()
        ' Clearing the undo stack keeps the loading itself from being undone.
        Me.CadPanel.UndoStack.Clear()
        lActiveControlType = ControlTypeEnum.None
        Me.ShowControl(ControlTypeEnum.GeneralProperties)


    End Sub

    Protected Overrides Sub ReadSpecialData(ByVal sr As MainClassLibrary.IO1.Rdr)

    End Sub

    Protected Overrides Function RequestFileUpdate(ByRef sr As MainClassLibrary.IO1.Rdr) As Boolean
        ' Files older than version 1.3 are rewritten in place; returning True tells the caller the
        ' reader was replaced.
        If FileVersion < New Version(1, 3, 0, 0) Then
            UpdateFileToVersion1_3(sr)
            Return True
        End If

        Return False

    End Function

    Protected Overrides Sub WriteSpecialData(ByVal sw As System.IO.StreamWriter)
        sw.WriteLine()
        ' The drawing is written through WriteEntityFilter, which drops level and shearwall
        ' entities; they are saved in the tables below.
        TormeVex.CadPanel.Write(lCadPanel, sw, IOOptionsEnum.All, Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf WriteEntityFilter)
        sw.WriteLine()

        sw.WriteLine("<<Begin Tables")
        MainClassLibrary.ApplicationFramework.ComponentBase.WriteTable(sw, Me, "SheathingAssemblies")
        MainClassLibrary.ApplicationFramework.ComponentBase.WriteTable(sw, Me, "Levels")
        For Each l As LevelBase In Levels
            ' One shearwall table per level, named like Levels("Level 01").Shearwalls, the form
            ' that UpdateFileToVersion1_3 and the table reader expect.
            MainClassLibrary.ApplicationFramework.ComponentBase.WriteTable(sw, Me, "Levels(""" & l.Name & """).Shearwalls")
        Next
        sw.WriteLine(">>End Tables")
    End Sub

    Private Shared Function WriteEntityFilter(ByVal e As eEntity) As Boolean
        ' Returns True only for entities kept in the drawing section, i.e. neither class "Level"
        ' nor "Shearwall".
        Return e.EntityClass.Name <> "Level" AndAlso e.EntityClass.Name <> "Shearwall"
    End Function

    Private Sub UpdateFileToVersion1_3(ByRef sr As MainClassLibrary.IO1.Rdr)
        'prior to Version 1.3, layer name changes layer attributes as represented
        'by its name. To fix this potential problem, the name has been dropped and uses
        'only its attributes to identify the layer.
        Dim flineType As Integer = 250
        ' The converted file is built in a temporary file and then copied back over the original
        ' stream.
        Dim modFile As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, Path.GetRandomFileName)
        Dim sw As StreamWriter = New StreamWriter(modFile)
        Dim line As String = ""
        Me.FileVersion = New Version(1, 3, 0, 0)
        sw.WriteLine("".PadLeft(flineType, "="c))
        sw.WriteLine()
        sw.WriteLine(My.Application.Info.ProductName)
        sw.WriteLine("Version: " & Me.FileVersion.ToString)

        ' Lines from the reader's current position up to and including "<<Begin LayerDictionary"
        ' are copied unchanged after the new header.
        While line <> "<<Begin LayerDictionary"
            line = sr.ReadLine
            sw.WriteLine(line)
        End While

        'Rename the attributes in the layer dictionary header.
        line = sr.ReadLine
        line = line.Replace("IsHidden", "IsUIHidden").Replace("|IsUIAllowedToDelete", "").Replace("|IsUIEntitiesReadOnly", "").Replace("|IsUIVisible", "")
        sw.WriteLine(line)

        'Drop the color, assembly and entity UI state columns of the layer dictionary
        line = sr.ReadLine
        Dim data As String()
        While line <> ">>End LayerDictionary"
            ' Example: a row "a|b|c|d|e|f|g" becomes "a|b|d|g"; the Substring drops the trailing
            ' separator.
            data = line.Split("|"c)
            line = ""
            For i As Integer = 0 To data.Length - 1
                Select Case i
                    Case 2, 4, 5    '2:color;3:name;4:assembly;5:EUIState
                    Case Else : line = line & data(i) & "|"
                End Select
            Next
            sw.WriteLine(line.Substring(0, line.Length - 1))
            line = MainClassLibrary.IO1.ReadBlankLines(sr)
        End While
        sw.WriteLine(line)

        line = sr.ReadLine
        While Not (line Like "Table = Levels(""Level *"").Shearwalls")

            ' "Layer = Level 01" becomes the Ground Story layer with EntityUIState "Level 01"; any
            ' other level, e.g. "Layer = Level 03", becomes Upper Stories with "EntityUIState =
            ' Level 03".
            If line Like "Layer = Level *" Then
                If line = "Layer = Level 01" Then
                    sw.WriteLine("Layer = Ground Story")
                    sw.WriteLine("EntityUIState = Level 01")
                Else
                    sw.WriteLine("Layer = Upper Stories")
                    sw.WriteLine("EntityUIState" & line.Substring("Layer".Length))
                End If
            ElseIf line Like "TextStyle = Default" Then
                sw.WriteLine("TextStyle = Default Text Style")
            Else
                sw.WriteLine(line)
            End If
            line = sr.ReadLine
        End While
        sw.WriteLine(line)

        Dim index As Integer
        Dim levelnum As Integer
        While line <> ">>End Tables"
            ' The level number is the two digits after the table prefix; the next line carries the
            ' row count after "=".
            levelnum = Integer.Parse(line.Substring("Table = Levels(""Level ".Length, 2))
            line = sr.ReadLine
            sw.WriteLine(line)
            index = Integer.Parse(line.Split("=".ToCharArray)(1))
            ' A table with rows gets a Layer column: its header gains "|Layer" and each row gains
            ' "|Ground Story" for level 1 or "|Upper Stories" for other levels.
            If index <> 0 Then
                sw.WriteLine(sr.ReadLine & "|Layer")
                For i As Integer = 1 To index
                    If levelnum = 1 Then
                        sw.WriteLine(sr.ReadLine & "|Ground Story")
                    Else
                        sw.WriteLine(sr.ReadLine & "|Upper Stories")
                    End If
                Next
            End If
            ' Lines up to the next shearwall table or the end marker are copied unchanged.
            While line <> ">>End Tables" AndAlso Not (line Like "Table = Levels(""Level *"").Shearwalls")
                line = sr.ReadLine
                sw.WriteLine(line)
            End While

        End While

        'Copy rest of file
        While Not sr.EndOfStream
            sw.WriteLine(sr.ReadLine)
        End While

        sw.Close()  ' closes modFile
        ' The temporary file is copied back into the original stream starting at position 0.
        sw = New StreamWriter(sr.BaseStream)
        sw.BaseStream.Position = 0

        Dim nsr As StreamReader = New StreamReader(modFile)
        While Not nsr.EndOfStream
            sw.WriteLine(nsr.ReadLine)
        End While
        sw.Flush()
        nsr.Close()
        File.Delete(modFile)

        ' The caller's reader is replaced by one on the same stream, positioned just past the
        ' "Version:" line.
        Dim modSr As MainClassLibrary.IO1.Rdr = New MainClassLibrary.IO1.Rdr(sw.BaseStream)
        sr = modSr
        modSr.BaseStream.Position = 0
        line = modSr.ReadLine
        While Not (line Like "Version:*")
            line = modSr.ReadLine
        End While

    End Sub

    Protected Overrides Sub Paginate(ByVal e As MainClassLibrary.Printing.PrintPageEventArgs)
        'Set the title margin argument for all controls; important to get the title margin set right for
        'the CheckPrintingLayout which takes place later.

        lCadPanel.CurrentLayout.SetPrintSettings(e.PrintDocument, DocumentForm.titleMargin)
        ' General properties are always printed; each control is shown before it paginates so it
        ' is part of the form.
        Me.ShowControl(ControlTypeEnum.GeneralProperties)
        ucGeneral.Paginate(e)

        If (lIncludeInReport And IncludeInReportEnum.SheatingAssemblies) <> 0 Then
            Me.ShowControl(ControlTypeEnum.SheathingAssemblies)
            ucSheathingAssemblies.Paginate(e)
        End If

        ' The levels control is printed if either the wall layout or the wall table is selected.
        If (lIncludeInReport And IncludeInReportEnum.WallLayout) > 0 OrElse (lIncludeInReport And IncludeInReportEnum.WallTable) > 0 Then
            Me.ShowControl(ControlTypeEnum.Levels)
            ucLevels.Paginate(e)
        End If

        ' The summary is printed only with a valid analysis as well as the Summary bit.
        If lIsAnalysisValid AndAlso (lIncludeInReport And IncludeInReportEnum.Summary) > 0 Then
            Me.ShowControl(ControlTypeEnum.Summary)
            ucSummary.Paginate(e)
        End If

    End Sub

#End Region ' Methods reading and writing the file

#Region "Private methods; evaluation of performance"

    Friend Shared Function GetLogNormalStdDev(ByVal s As EvaluationSet, ByVal direction As BackboneTypeEnum) As Double

        ' Linear between 0.6 at Cd = 0 and 0.5 at Cd = 1; Cd = 0.5 gives 0.55.
        Return s.DegradationRatioCd(direction) * 0.5 + (1 - s.DegradationRatioCd(direction)) * 0.6

    End Function

    Friend Shared Function GetPOE(ByVal Sd As Double, ByVal Smean As Double, ByVal beta As Double, ByRef returnPOE As Double) As Boolean
        Try
            ' Any exception from the CDF makes this return False and leaves returnPOE unchanged.
            returnPOE = MainClassLibrary.Math1.LogNormalCDF(Sd, Math.Log(Smean), beta)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Friend Shared Function GetPOENumber(ByVal poeMode As POEEnum) As Double

        ' Reads the two characters after the first in the enum name: "P20" gives 0.20 and "P05"
        ' gives 0.05, so names must be a letter followed by two digits.
        Dim Spoe As String = poeMode.ToString
        Return Double.Parse(Spoe.Substring(1, 2)) / 100

    End Function

    Friend Shared Function GetSpectralCapacity(ByVal s As EvaluationSet, ByVal direction As BackboneTypeEnum, ByVal driftCriteria As DriftCriteriaEnum, ByVal poe As POEEnum) As Double
        ' The drift criterion value is reused as the coefficient key part for OSL or OD.
        Dim K As SpectralCoefficientEnum = CType(driftCriteria, SpectralCoefficientEnum)
        Dim b As DocumentForm = s.Building
        Dim Cd As Double = s.DegradationRatioCd(direction)
        Dim Au As Double = s.UpperStrengthRatioAu(direction)
        Dim Qs As Double = s.StoryHeightAdjustmentFactorQs
        Dim Ct As Double = s.TorsionRatioCt
        Dim Aw As Double = s.WeakStoryRatioAw(direction)

        'Calculate the capacity at Cd = 1
        Dim Sai As Double = b.lSpectralCoefficients(K + SpectralCoefficientEnum.CdIsOne + SpectralCoefficientEnum.gammaU)
        Dim Bi As Double = b.lSpectralCoefficients(K + SpectralCoefficientEnum.CdIsOne + SpectralCoefficientEnum.alphaU)
        Dim Ci As Double = b.lSpectralCoefficients(K + SpectralCoefficientEnum.CdIsOne + SpectralCoefficientEnum.alphaW)
        Dim Pfactor As Double = b.lPOEFactors(POEEnum.OD + poe)
        ' The torsion factor has a floor of 0.3: Ct = 1.6 gives 1 - 0.8 = 0.2, so 0.3 is used.
        Dim SaAu As Double = (Bi + Ci * Aw) * Math.Max(0.3, 1 - 0.5 * Ct) * Qs * Au ^ Sai * Pfactor

        'Calculate the backbone capacity at non-unity Cd
        Sai = b.lSpectralCoefficients(K + SpectralCoefficientEnum.gammaU)
        Bi = b.lSpectralCoefficients(K + SpectralCoefficientEnum.alphaU)
        Ci = b.lSpectralCoefficients(K + SpectralCoefficientEnum.alphaW)
        Pfactor = b.lPOEFactors(POEEnum.OSL + poe)
        Dim SaAun As Double = (Bi + Ci * Aw) * Math.Max(0.3, 1 - 0.5 * Ct) * Qs * Au ^ Sai * Pfactor

        'Calculate weighted average of the two capacities.
        Return Cd ^ 3 * SaAu + (1 - Cd ^ 3) * SaAun
    End Function

    ''' <summary>
    ''' Loads the coefficient and POE factor tables from two embedded tab-separated resources;
    ''' column 0 of each data row is skipped.
    ''' </summary>
    Private Sub ReadSpectralCapacityData()
        Dim poe As POEEnum = POEEnum.P05
        Dim poeIndex As Integer = 0
        'Read the spectral coefficients
        Dim fn As String = "SpectralCapacityCoef.txt"
        Dim st As Stream = MainClassLibrary.IO1.GetEmbeddedResource(fn)
        Dim sr As StreamReader = New StreamReader(st)
        Dim l As String
        Dim td As String()

        sr.ReadLine()    'blank line
        sr.ReadLine()    'description
        ' Columns 1 to 3 hold gammaU, alphaU and alphaW; invariant culture keeps the decimal point
        ' independent of the user's locale.
        l = sr.ReadLine()    'real data at OSL
        td = l.Split(CChar(vbTab))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.gammaU, Double.Parse(td(1), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.alphaU, Double.Parse(td(2), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.alphaW, Double.Parse(td(3), Globalization.CultureInfo.InvariantCulture))
        l = sr.ReadLine    'real data at OD
        td = l.Split(CChar(vbTab))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.gammaU, Double.Parse(td(1), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.alphaU, Double.Parse(td(2), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.CdIsOne Or SpectralCoefficientEnum.alphaW, Double.Parse(td(3), Globalization.CultureInfo.InvariantCulture))
        ' The second block holds the coefficients without CdIsOne, again one OSL row and then one
        ' OD row.
        sr.ReadLine()    'description
        l = sr.ReadLine()    'real data at OSL
        td = l.Split(CChar(vbTab))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.gammaU, Double.Parse(td(1), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.alphaU, Double.Parse(td(2), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OSL Or SpectralCoefficientEnum.alphaW, Double.Parse(td(3), Globalization.CultureInfo.InvariantCulture))
        l = sr.ReadLine    'real data at OD
        td = l.Split(CChar(vbTab))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.gammaU, Double.Parse(td(1), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.alphaU, Double.Parse(td(2), Globalization.CultureInfo.InvariantCulture))
        lSpectralCoefficients.Add(SpectralCoefficientEnum.OD Or SpectralCoefficientEnum.alphaW, Double.Parse(td(3), Globalization.CultureInfo.InvariantCulture))
        sr.Close()

        'Read POE factors
        fn = "X_Xmean.txt"
        st = MainClassLibrary.IO1.GetEmbeddedResource(fn)
        sr = New StreamReader(st)
        For index As Integer = 1 To 3
            sr.ReadLine()
        Next
        ' One row per POE from P05 up to P50, column 1 keyed with OD and column 2 with OSL; the
        ' next key is 2 raised to the row count, so the rows must follow the enum's power-of-two
        ' order.
        While poe <= POEEnum.P50
            l = sr.ReadLine() 'new data line
            td = l.Split(CChar(vbTab))
            lPOEFactors.Add(poe + POEEnum.OD, Double.Parse(td(1), Globalization.CultureInfo.InvariantCulture))
            lPOEFactors.Add(poe + POEEnum.OSL, Double.Parse(td(2), Globalization.CultureInfo.InvariantCulture))
            poeIndex += 1
            poe = CInt(2 ^ poeIndex)
        End While
        sr.Close()


    End Sub

    Private Shared Sub UpdateEvaluationLog(ByVal b As DocumentForm)
        ' Label width is the 31-character label plus 2 = 33, and section rules are padded with
        ' dashes to 33 + 36 + 30 = 99 characters.
        Dim labelLength As Integer = "Upper-story Strength Ratio (Au)".Length + 2
        Dim colLength As Integer = 18
        Const fmt2 As String = "0.000"
        Const fmt1 As String = "#,##0.0"
        Dim sr As String = ""
        Dim jmod As BackboneTypeEnum
        Dim evrXmod As EvaluationSet = b.lEvaluationSetAfterRetrofit
        Dim evrX As EvaluationSet = b.lEvaluationSetBeforeRetrofit
        Dim imod As BackboneTypeEnum

        'Update the evaluation
        EvaluateRetrofit(b)
        'Create the evaluation log
        sr = sr & "Evaluation Log".PadRight(labelLength + 2 * colLength + 30, "-"c) & vbLf & vbLf
        sr = sr & "Executive Summary".PadRight(labelLength + 2 * colLength + 30, "-"c) & vbLf
        For Each jmod In {BackboneTypeEnum.X, BackboneTypeEnum.Y}
            sr = sr & jmod.ToString & "-Direction: "

            ' OtherMeasuresRequired replaces the summary sentence about existing and retrofitted
            ' performance.
            If ((b(jmod) And EvaluationStatusEnum.OtherMeasuresRequired) > 0) Then
                sr = sr & "OTHER RETROFIT MEASURES MAY BE REQUIRED." & vbLf
            Else

                If (b(jmod) And EvaluationStatusEnum.ExistingPerformanceNotAdequate) <> 0 Then sr = sr & "Existing performance is NOT ADEQUATE; " Else sr = sr & "Existing performance is ADEQUATE; "
                If b.HasRetrofit(jmod) Then
                    If (b(jmod) And EvaluationStatusEnum.RetrofitPerformanceAdequate) <> 0 Then sr = sr & "Retrofitted performance is ADEQUATE." & vbLf Else sr = sr & "Retrofitted performance is INADEQUATE." & vbLf
                Else
                    sr = sr & "No retrofit modeled." & vbLf
                End If
            End If

        Next

        sr = sr & "Building Weight (W) = ".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.WeightAbove, "kips", fmt1) & vbLf
        sr = sr & "Story Height Adjustment (Qs) = ".PadRight(labelLength) & evrX.StoryHeightAdjustmentFactorQs.ToString(fmt2) & vbLf
        sr = sr & vbLf

        sr = sr & "Torsion Properties".PadRight(labelLength + 2 * colLength + 30, "-"c) & vbLf
        ' A second column for after-retrofit values appears when any direction has a retrofit.
        If b.HasRetrofit(BackboneTypeEnum.X) OrElse b.HasRetrofit(BackboneTypeEnum.Y) Then
            sr = sr & "".PadRight(labelLength) & "Before Retrofit".PadRight(colLength) & "After Retrofit".PadRight(colLength) & vbLf
            sr = sr & "Eccentricity (ex, ey)".PadRight(labelLength) & Units.GetFormattedString(evrX.EccentricityAbs, "in", "0'-0 0/0""").PadRight(colLength) & Units.GetFormattedString(evrXmod.EccentricityAbs, "in", "0'-0 0/0""").PadRight(colLength) & vbLf
            sr = sr & "Torsion Demand (Tau)".PadRight(labelLength) & ((evrX.TorsionDemandTau).ToString(fmt1) & " kip-in").PadRight(colLength) & ((evrXmod.TorsionDemandTau).ToString(fmt1) & " kip-in").PadRight(colLength) & vbLf
            sr = sr & "Torsion Strength (T)".PadRight(labelLength) & ((evrX.TorsionStrengthT).ToString(fmt1) & " kip-in").PadRight(colLength) & ((evrXmod.TorsionStrengthT).ToString(fmt1) & " kip-in").PadRight(colLength) & vbLf
            sr = sr & "Torsion Ratio (Ct)".PadRight(labelLength) & (evrX.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & (evrXmod.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & vbLf
            sr = sr & "Reduction (1-0.5Ct)".PadRight(labelLength) & (1 - 0.5 * evrX.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & (1 - 0.5 * evrXmod.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & vbLf
        Else
            sr = sr & "".PadRight(labelLength) & "Current Condition".PadRight(colLength) & vbLf
            sr = sr & "Eccentricity (ex, ey)".PadRight(labelLength) & Units.GetFormattedString(evrX.EccentricityAbs, "in", "0'-0 0/0""").PadRight(colLength) & vbLf
            sr = sr & "Torsion Demand (tau)".PadRight(labelLength) & ((evrX.TorsionDemandTau).ToString(fmt1) & " kip-in").PadRight(colLength) & vbLf
            sr = sr & "Torsion Strength (T)".PadRight(labelLength) & ((evrX.TorsionStrengthT).ToString(fmt1) & " kip-in").PadRight(colLength) & vbLf
            sr = sr & "Torsion Ratio (Ct)".PadRight(labelLength) & (evrX.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & vbLf
            sr = sr & "Reduction (1-0.5Ct)".PadRight(labelLength) & (1 - 0.5 * evrX.TorsionRatioCt).ToString(fmt2).PadRight(colLength) & vbLf
        End If
        sr = sr & vbLf

        'Determine maximum and minimum strengths
        If b.HasRetrofit(BackboneTypeEnum.X) OrElse b.HasRetrofit(BackboneTypeEnum.Y) Then
            'Determine retrofit limits for retrofitted ground story strength (existing plus new).
            Dim D As Double = b.lGroundLevel.LevelAbove.CadShape.BoundingBox.Width
            Dim Bdim As Double = b.lGroundLevel.LevelAbove.CadShape.BoundingBox.Height
            sr &= "Limits on Eccentricity of Retrofitted Ground Story".PadRight(labelLength + 2 * colLength + 30, "-"c) & vbLf
            sr &= "Building Dimensions (Lx, Ly)".PadRight(labelLength) & ("{" & Units.GetFormattedString(D, "in", "0'-0 0/0""") & ", " & Units.GetFormattedString(Bdim, "in", "0'-0 0/0""") & "}").PadRight(colLength) & vbLf
            sr &= "             10% of (Lx, Ly)".PadRight(labelLength) & ("{" & Units.GetFormattedString(0.1 * D, "in", "0'-0 0/0""") & ", " & Units.GetFormattedString(0.1 * Bdim, "in", "0'-0 0/0""") & "}").PadRight(colLength) & vbLf
            sr &= "Minimum Possible (eMinX, eMinY)".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.EccentricityMin, "in", "0'-0 0/0""").PadRight(colLength) & vbLf
            sr &= "Maximum Allowed (eMaxX, eMaxY)".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.EccentricityMax, "in", "0'-0 0/0""").PadRight(colLength) & vbLf
            sr &= vbLf
        End If

        For Each imod In {BackboneTypeEnum.X, BackboneTypeEnum.Y}

            sr = sr & (imod.ToString & "-Direction").PadRight(labelLength + 2 * colLength + 30, "-"c) & vbLf

            sr = sr & "Controlling Upper Story: " & evrX.ControllingUpperLevel(imod).Description & vbLf

            sr = sr & "Upper-story Strength (Vu)".PadRight(labelLength) & Units.GetFormattedString(evrX.ControllingUpperLevel(imod).GetStrength(imod + 1), "kips", fmt1).PadRight(colLength) & vbLf
            sr = sr & "Upper-story Strength Ratio (Au)".PadRight(labelLength) & (evrX.UpperStrengthRatioAu(imod)).ToString(fmt2).PadRight(colLength) & vbLf
            sr = sr & "Upper-story Strength Ratio (Cu)".PadRight(labelLength) & (evrX.UpperStrengthRatioCu(imod)).ToString(fmt2).PadRight(colLength) & vbLf

            'Determine retrofit limits for ground story strength (existing plus new).
            sr = sr & vbLf
            sr = sr & "Ground-Story Strength Limits" & vbLf
            sr = sr & "Target (Vr1)".PadRight(labelLength) & Units.GetFormattedString(b.MinGroundStrength(imod), "kips", fmt1).PadRight(colLength) & vbLf
            sr = sr & "Estimated Minimum (Vr,min)".PadRight(labelLength) & Units.GetFormattedString(b.MinEstimatedGroundStrength(imod), "kips", fmt1).PadRight(colLength) & vbLf
            sr = sr & "Maximum (Vr,max)".PadRight(labelLength) & Units.GetFormattedString(b.MaxGroundStrength(imod), "kips", fmt1).PadRight(colLength) & vbLf
            sr = sr & "0.9 Vr,max".PadRight(labelLength) & Units.GetFormattedString(b.MaxGroundStrength(imod) * 0.9, "kips", fmt1).PadRight(colLength) & vbLf
            sr = sr & vbLf
            If (b(imod) And EvaluationStatusEnum.ExistingPerformanceNotAdequate) <> 0 Then
                ' The required added strength is estimated as the minimum ground strength less the
                ' existing ground strength.
                sr = sr & "Est. of dV req'd (Vr1 - V1)".PadRight(labelLength) & Units.GetFormattedString(b.MinGroundStrength(imod) - b.lGroundLevel.GetStrength(imod + 1), "kips", "0.0") & vbLf
                sr = sr & "Added Retrofit Strength, (dV1)".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.DeltaV1(imod), "kips", "0.0") & vbLf
                sr = sr & vbLf
            End If

            If b.HasRetrofit(imod) Then
                sr = sr & "".PadRight(labelLength) & "Before Retrofit".PadRight(colLength) & "After Retrofit".PadRight(colLength) & vbLf
                sr = sr & "Ground-story Strength (V1)".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.GetStrength(imod + 1), "kips", fmt1).PadRight(colLength) & Units.GetFormattedString(b.lGroundLevel.GetStrength(imod + 2), "kips", fmt1).PadRight(colLength) & vbLf

                sr = sr & "Base Shear Ratio (C1)".PadRight(labelLength) & evrX(imod).ToString(fmt2).PadRight(colLength) & evrXmod(imod).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Degradation Ratio (Cd)".PadRight(labelLength) & evrX.DegradationRatioCd(imod).ToString(fmt2).PadRight(colLength) & evrXmod.DegradationRatioCd(imod).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Weak-story Strength Ratio (Aw)".PadRight(labelLength) & evrX.WeakStoryRatioAw(imod).ToString(fmt2).PadRight(colLength) & evrXmod.WeakStoryRatioAw(imod).ToString(fmt2).PadRight(colLength) & vbLf
                ' A too-strong retrofit shows only the before-retrofit capacity.
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then
                    'Don't evaluate spectral capacity of upper bound to the retrofit; just give the lower bound
                    sr = sr & ("Spectral Capacity (Sc: " & b.lPOEMode.ToString & ", OSL)").PadRight(labelLength) & evrX.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & _
                                                                                "Retrofit too strong".PadRight(colLength) & vbLf
                Else
                    sr = sr & ("Spectral Capacity (Sc: " & b.lPOEMode.ToString & ", OSL)").PadRight(labelLength) & evrX.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & _
                                                                                evrXmod.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & vbLf
                End If
            Else
                sr = sr & "".PadRight(labelLength) & "Current Condition".PadRight(colLength) & vbLf
                sr = sr & "Ground-story Strength (V1)".PadRight(labelLength) & Units.GetFormattedString(b.lGroundLevel.GetStrength(imod + 1), "kips", fmt1).PadRight(colLength) & vbLf
                sr = sr & "Base Shear Ratio (C1)".PadRight(labelLength) & evrX(imod).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Degradation Ratio (Cd)".PadRight(labelLength) & evrX.DegradationRatioCd(imod).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Weak-story Strength Ratio (Aw)".PadRight(labelLength) & evrX.WeakStoryRatioAw(imod).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & ("Spectral Capacity (Sc: " & b.lPOEMode.ToString & ", OSL)").PadRight(labelLength) & evrX.PxxSpectralCapacity(imod, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & vbLf
            End If
            sr = sr & vbLf & vbLf
            ' The too-strong classification also carries ExistingPerformanceNotAdequate, so such a
            ' direction takes this first branch.
            If (b(imod) And EvaluationStatusEnum.ExistingPerformanceNotAdequate) <> 0 Then
                sr = sr & "Retrofit REQUIRED:" & vbLf & (b.RetrofitReason(imod)) & vbLf
                ' Exact equality tells whether Math.Min in EvaluateRetrofit chose 0.9 Vr,max or
                ' the estimated minimum, which picks the wording of the range.
                If b.MinGroundStrength(imod) = 0.9 * b.MaxGroundStrength(imod) Then
                    sr = sr & "Acceptable range of retrofitted ground floor strength (existing plus" & vbLf & _
                                          "new) is (0.9 Vr,max) " & (b.MinGroundStrength(imod)).ToString(fmt1) & " to (1.1 Vr,max) " & (1.1 * b.MaxGroundStrength(imod)).ToString(fmt1) & " kips." & vbLf & vbLf
                Else
                    sr = sr & "Acceptable range of retrofitted ground floor strength (existing plus" & vbLf & _
                                    "new) is approximately (Vr,min) " & (b.MinGroundStrength(imod)).ToString(fmt1) & " to (1.1 Vr,max) " & (1.1 * b.MaxGroundStrength(imod)).ToString(fmt1) & " kips." & vbLf & vbLf

                End If
            ElseIf (b(imod) And EvaluationStatusEnum.ExistingTooStrong) <> 0 Then
                sr = sr & "OTHER RETROFIT MEASURES REQUIRED:" & vbLf & (b.RetrofitReason(imod)) & vbLf
            ElseIf (b(imod) And EvaluationStatusEnum.ExistingPerformanceAdequate) <> 0 Then
                sr = sr & "Retrofit NOT REQUIRED:" & vbLf & (b.RetrofitReason(imod)) & vbLf

            Else
                Throw New Exception
            End If
            If b.HasRetrofit(imod) Then
                If (b(imod) And EvaluationStatusEnum.RetrofitPerformanceAdequate) <> 0 Then
                    sr = sr & "Current retrofitted performance is ADEQUATE." & vbLf
                    If (b(imod) And EvaluationStatusEnum.RetrofitPerformanceBtwnPOEAndMedian) <> 0 Then
                        sr = sr & (b.RetrofitInadequteReason(imod)) & vbLf
                    End If
                Else
                    ' Strength in range or eccentricity too large, without adequate performance,
                    ' is reported as possibly adequate with its reason.
                    If (b(imod) And (EvaluationStatusEnum.RetrofitInStrengthRange Or EvaluationStatusEnum.EccentricityTooLarge)) <> 0 Then
                        sr = sr & "Current retrofit is POSSIBLY ADEQUATE: " & vbLf &
                                        (b.RetrofitInadequteReason(imod)) & vbLf
                    Else
                        If (b(imod) And EvaluationStatusEnum.RetrofitInStrengthRange) <> 0 Then
                            sr &= "The actual required strength may  vary slightly; the goal is to" & vbLf &
                                    "increase the spectral capacity (Sc: " & b.lPOEMode.ToString & ", OSL) above Sd without " & vbLf &
                                    "exceeding the maximum allowable retrofit." & vbLf & vbLf
                        End If
                        sr = sr & "Current retrofit is INADEQUATE: " & vbLf &
                                        (b.RetrofitInadequteReason(imod)) & vbLf
                    End If

                End If
            Else
                sr = sr & "No retrofit modeled." & vbLf
            End If
            sr = sr & vbLf & vbLf

        Next
        b.lEvaluationLog = sr
    End Sub

    ''' <summary>
    ''' Builds the performance log: change in POE from the retrofit, the envelope of both
    ''' directions, then each direction's beta, median capacities and POE.
    ''' </summary>
    Private Shared Sub UpdatePerformanceLog(ByVal b As DocumentForm)
        ' Same 33-character label width; section rules are padded to 33 + 36 + 4 = 73 characters.
        Dim labelLength As Integer = "Upper-story Strength Ratio (Au)".Length + 2
        Dim colLength As Integer = 18
        Const fmt2 As String = "0.000"
        Const fmt1 As String = "0.0"

        Dim sr As String = ""
        Dim ExistingPerformanceNotAdequateFlag As Boolean
        Dim imod As BackboneTypeEnum
        Dim gl As GroundLevel = b.lGroundLevel
        Dim evrXmod As EvaluationSet = b.lEvaluationSetAfterRetrofit
        Dim evrX As EvaluationSet = b.lEvaluationSetBeforeRetrofit

        sr = sr & "Performance Log".PadRight(labelLength + 2 * colLength + 4, "-"c) & vbLf & vbLf
        If b.HasRetrofit(BackboneTypeEnum.X) OrElse b.HasRetrofit(BackboneTypeEnum.Y) Then
            ' deltaP is the before-retrofit POE minus the after-retrofit POE for the envelope, so
            ' a positive value means the retrofit lowered the POE.
            sr = sr & "Change in Probabilities of Exceedance due to Retrofit:" & vbLf & _
                "OD, deltaP = " & (evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD) - evrXmod.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD)).ToString(fmt2) & vbLf & _
                "OSL, deltaP = " & (evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL) - evrXmod.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL)).ToString(fmt2) & vbLf
            sr = sr & vbLf
        End If
        sr = sr & "Envelope of X- and Y-Direction".PadRight(labelLength + 2 * colLength + 4, "-"c) & vbLf
        If b.HasRetrofit(BackboneTypeEnum.X) OrElse b.HasRetrofit(BackboneTypeEnum.Y) Then
            sr = sr & "".PadRight(labelLength) & "Before Retrofit".PadRight(colLength) & "After Retrofit".PadRight(colLength) & vbLf
            If (b(BackboneTypeEnum.X) And EvaluationStatusEnum.RetrofitTooStrong) > 0 OrElse (b(BackboneTypeEnum.Y) And EvaluationStatusEnum.RetrofitTooStrong) > 0 Then
                sr = sr & "Probability of Exceedance (OD)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD).ToString(fmt2).PadRight(colLength) & "Retrofit too strong".PadRight(colLength) & vbLf
                sr = sr & "Probability of Exceedance (OSL)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & "Retrofit too strong".PadRight(colLength) & vbLf
            Else
                sr = sr & "Probability of Exceedance (OD)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD).ToString(fmt2).PadRight(colLength) & evrXmod.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Probability of Exceedance (OSL)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & evrXmod.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & vbLf
            End If

        Else
            sr = sr & "".PadRight(labelLength) & "Current Condition".PadRight(colLength) & vbLf
            sr = sr & "Probability of Exceedance (OD)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OD).ToString(fmt2).PadRight(colLength) & vbLf
            sr = sr & "Probability of Exceedance (OSL)".PadRight(labelLength) & evrX.POE(BackboneTypeEnum.None, DriftCriteriaEnum.OSL).ToString(fmt2).PadRight(colLength) & vbLf
        End If
        sr = sr & vbLf


        For Each imod In {BackboneTypeEnum.X, BackboneTypeEnum.Y}
            sr = sr & (imod.ToString & "-Direction").PadRight(labelLength + 2 * colLength + 4, "-"c) & vbLf
            ' The flag is set from the ExistingTooStrong bit; when it is set, each before-retrofit
            ' cell prints "Too strong" in place of a number.
            ExistingPerformanceNotAdequateFlag = (b(imod) And EvaluationStatusEnum.ExistingTooStrong) <> 0
            If b.HasRetrofit(imod) Then
                sr = sr & "".PadRight(labelLength) & "Before Retrofit".PadRight(colLength) & "After Retrofit".PadRight(colLength) & vbLf
                sr = sr & "Beta".PadRight(labelLength)
                If ExistingPerformanceNotAdequateFlag Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrX.Beta(imod)).ToString(fmt2).PadRight(colLength)
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrXmod.Beta(imod)).ToString(fmt2).PadRight(colLength)
                sr = sr & vbLf
                sr = sr & "Median Spectral Capacity (OD)".PadRight(labelLength)
                If ExistingPerformanceNotAdequateFlag Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrX.MedianSpectralCapacity(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength)
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrXmod.MedianSpectralCapacity(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength)
                sr = sr & vbLf

                sr = sr & "Median Spectral Capacity (OSL)".PadRight(labelLength)
                If ExistingPerformanceNotAdequateFlag Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrX.MedianSpectralCapacity(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength)
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrXmod.MedianSpectralCapacity(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength)
                sr = sr & vbLf

                sr = sr & "Probability of Exceedance (OD)".PadRight(labelLength)
                If ExistingPerformanceNotAdequateFlag Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrX.POE(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength)
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrXmod.POE(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength)
                sr = sr & vbLf

                sr = sr & "Probability of Exceedance (OSL)".PadRight(labelLength)
                If ExistingPerformanceNotAdequateFlag Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrX.POE(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength)
                If (b(imod) And EvaluationStatusEnum.RetrofitTooStrong) <> 0 Then sr = sr & "Too strong".PadRight(colLength) Else sr = sr & (evrXmod.POE(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength)
                sr = sr & vbLf
            ElseIf ExistingPerformanceNotAdequateFlag Then
                sr = sr & "Existing too strong" & vbLf
            Else
                sr = sr & "".PadRight(labelLength) & "Current Condition".PadRight(colLength) & vbLf
                sr = sr & "Beta".PadRight(labelLength) & (evrX.Beta(imod)).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Median Spectral Capacity (OD)".PadRight(labelLength) & (evrX.MedianSpectralCapacity(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Median Spectral Capacity (OSL)".PadRight(labelLength) & (evrX.MedianSpectralCapacity(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Probability of Exceedance (OD)".PadRight(labelLength) & (evrX.POE(imod, DriftCriteriaEnum.OD)).ToString(fmt2).PadRight(colLength) & vbLf
                sr = sr & "Probability of Exceedance (OSL)".PadRight(labelLength) & (evrX.POE(imod, DriftCriteriaEnum.OSL)).ToString(fmt2).PadRight(colLength) & vbLf
            End If
            sr = sr & vbLf & vbLf
            ' Assigned after each direction, so after the loop it holds both directions' sections.
            b.lPerformanceLog = sr
        Next


    End Sub

#End Region ' Private methods; evaluation of performance



End Class
