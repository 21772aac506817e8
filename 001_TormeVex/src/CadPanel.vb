' Holds the declarations, setup and editor docking for a panel-based drawing surface. The
' constructor allocates the registries, lists, formats and defaults, then calls Init. Init builds
' the console, cursor, labels, buffers, transactors and dictionaries, wires their change handlers
' and reads global settings, with undo and drawing suppressed until it finishes. The editor
' properties create editor panels on demand. ShowEditor and HideEditor keep editorList and
' editorTypeDictonary in step and place the shown editors as a right-to-left row ending at the
' toolstrip. HideEditor and HideAllEditorsInternal reset the view limit after a change unless
' suppressOnResize is raised.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports MainClassLibrary

Partial Public Class CadPanel
    Inherits System.Windows.Forms.Panel
    Implements IHelpProvider
    Implements IRaisesObjectChangedEvent
    Implements IUnitsProvider
    Implements IRaisesStatusEvents
    Implements ITransformPCS

#Region "Members"

    ''' <summary>
    ''' Command category identifiers. Keep values stable, since ItCommand.Category returns them as
    ''' plain integers.
    ''' </summary>
    Public Enum CommandCategoryEnum
        None = 0
        Annotate = 1
        Block = 2
        Control = 3
        Copy = 4
        Create = 5
        Edit = 6
        Layer = 7
        Printing = 8
    End Enum

    ''' <summary>
    ''' Keys into lCrossSectionProviders. Init registers the AISC provider under 0 and the wood
    ''' provider under 1, using the same literal values.
    ''' </summary>
    Public Const CrossSectionProvider_AISC As Integer = 0
    Public Const CrossSectionProvider_Wood As Integer = 1

    ''' <summary>
    ''' Field delimiter for the I/O records.
    ''' </summary>
    Public Const IO_dlim As Char = "|"c

    ''' <summary>
    ''' I/O record codes. The codes are written as plain integers, so changing a value breaks
    ''' reading of existing data.
    ''' </summary>
    Public Enum PersistObjectEnum
        ''' <summary>
        ''' Codes are spaced by ten. PropertyHeader takes 91, directly after EntityClassHeader.
        ''' </summary>
        BlockDefinition = 10
        CadPanelPreDictSettings = 20
        CadPanelPostDictSettings = 30
        CadPanelLayerColorOverrides = 40
        ClassSpecificData = 50
        DictListOfItems = 60
        DictListOfNames = 70
        Entity = 80
        EntityClassHeader = 90
        PropertyHeader = 91
        EntityList = 100
        LayerOverride = 110
        LayerOverrideList = 120
        Layout = 130
        LayoutSettings = 140
    End Enum

    ''' <summary>
    ''' Units identifiers, decoded by GetUnits. The tracking variants are separate identifiers, so
    ''' tracking and dimension formats can be set independently.
    ''' </summary>
    Public Enum UnitsEnum
        ''' <summary>
        ''' Each tracking identifier is its base identifier plus one: Length 2 gives LengthTracking
        ''' 3, and Area 4 gives AreaTracking 5.
        ''' </summary>
        None = 0
        Angle = 1
        Length = 2
        LengthTracking = 3
        Area = 4
        AreaTracking = 5
        SectionModulus = 6
        SectionModulusTracking = 7
        MomentOfInertia = 8
        MomentOfInertiaTracking = 9
    End Enum
#End Region

#Region "Editors"

    ''' <summary>
    ''' Protected, and backing an Overridable property, so a derived class can assign and return its
    ''' own options editor instance.
    ''' </summary>
    Protected lCadPanelOptionsEditor As CadPanelOptionsEditor

    ''' <summary>
    ''' Maps the runtime type of each shown editor to its instance. ShowEditor consults it to refuse
    ''' a second editor of the same type, and HideEditor removes the entry.
    ''' </summary>
    Private editorTypeDictonary As Dictionary(Of Type, EditorBase)
    ''' <summary>
    ''' Shown editors in the order they were shown. The first sits next to the toolstrip and each
    ''' later one sits to its left, so GetEditorLeft reads the Left of the last entry.
    ''' </summary>
    Private editorList As List(Of EditorBase)

    Private lBlockDictionaryEditor As BlockDictionaryEditor
    Private lEntityEditor As EntityEditor
    Private lFindReplaceEditor As FindReplaceEditor
    Private lLayerEditor As LayerEditor
    Private lLayoutEditor As LayoutEditor
    ''' <summary>
    ''' HideEditor skips its SetViewLimit call while this is True. HideAllEditorsInternal raises it
    ''' for its hide loop and then sets the view limit at most once itself.
    ''' </summary>
    Private suppressOnResize As Boolean
    Private lTextStyleEditor As TextStyleEditor

#End Region

#Region "Events"

    Public Shadows Event AnnotationScaleChanged As AnnotationScaleChangedEventHandler
    Public Shadows Event BeforeMouseDown As BeforeMouseEventHandler
    Public Shadows Event BeforeMouseMove As BeforeMouseEventHandler
    Public Shadows Event BeforeMouseUp As BeforeMouseEventHandler
    Public Shadows Event BeforeMouseWheel As BeforeMouseEventHandler
    Friend Event ConsoleCommandIssued As ConsoleEventHandler
    Public Shadows Event CurrentTransactorChanged As CurrentTransactorChangedEventHandler
    Public Shadows Event DisplayColorsChanged As EventHandler
    ''' <summary>
    ''' Also raised as SettingChanged (IRaisesObjectChangedEvent.Changed), so interface
    ''' subscribers receive document setting changes.
    ''' </summary>
    Public Shadows Event DocumentSettingChanged As ObjectChangedEventHandler
    Public Shadows Event DrawTemp As DrawTempEventHandler
    Public Event DictionaryClosed As DictionaryClosedEventHandler
    Public Shadows Event EntityList_Changed As ListChangedEventHandler
    Public Shadows Event GlobalSettingChanged As ObjectChangedEventHandler
    Public Shadows Event LayerOverridesChanged As EventHandler
    Public Shadows Event LineStyleScaleChanged As EventHandler

#End Region

#Region "Entity Registration Dictionaries"

    Friend entityClassHeader_Props As Dictionary(Of eEntity.cEntity, String())
    Friend entityClassHeader_CustomProps As Dictionary(Of eEntity.cEntity, String())
    Friend entityClassRegistryByIOIndex As List(Of eEntity.cEntity)
    Friend headerPropertyNames As Dictionary(Of Integer, String())

#End Region

#Region "Properties"

    Private docSettingsPostDictLst As List(Of String)
    Private docSettingsPreDictLst As List(Of String)

    '^used to save transactors to clipboard, and/or read data from another instance
    Private Const cbExchangeName As String = "CadPanelExchange"

    Private globalSettingsNames As List(Of String)

    Private lAngleFormatDimensionDefault As AngleFormat
    Private lAngleFormatTracking As AngleFormat
    Private lAnnotationSpacing As Double

    Private lAnnotationStyle As AnnotationStyle

    Private lArrowMoveFactor As Double
    Private lBlockDictionary As BlockDictionary

    Private buffer0 As BufferedGraphics
    Private buffer1 As BufferedGraphics
    ''' <summary>
    ''' Init sets MaximumBuffer to the screen size before CreateBuffers. Buffer requests up to that
    ''' size are served from this context rather than from a temporary one.
    ''' </summary>
    Private lBufferedGraphicsContext As System.Drawing.BufferedGraphicsContext
    Private lClipBitmap As Boolean
    Private lClipMetafile As Boolean
    Private lCommandRegistry As Dictionary(Of String, ItCommand)
    Private lConsole As TextBoxConsole
    Private lCrossSectionProviders As Dictionary(Of Integer, CrossSectionProvider)
    Private lCurrentEntityList As Layout.LayoutEntityList
    Private lCurrentLayout As Layout
    Private lCurrentEntityUIState As EntityUIState
    Protected currentItemProviders As List(Of IReferenceDictionary)
    Private lCurrentLayer As Layer
    Private lCurrentTextStyle As TextStyle
    Private lCurrentTransactor As tTransactor
    Private lCurrentTransactorCallback As TransactorCallBack
    Private lCurrentViewLimit As BoxAligned
    Private lCursorCP As CadPanelCursor
    Private lCursorModeBeforePanning As CadPanelCursor.CursorModeEnum
    Private lCustomPropertySets As Dictionary(Of String, CustomPropertySet)
    Private lDisplayAlternateColors As Boolean
    Private lDisplayColors As ColorSet
    Private lDownAndDragMode As Boolean

    Private drawingAreaHeight As Single

    Friend drawLayerHandler As LayerDrawItemHandler

    Private lEMFType As System.Drawing.Imaging.EmfType
    Private entityClassRegistryByName As Dictionary(Of String, eEntity.cEntity)
    Private entityClassRegistryBycType As Dictionary(Of Type, eEntity.cEntity)
    Private entityClassRegistryByeType As Dictionary(Of Type, eEntity.cEntity)

    Private lEntityUIStateDictionary As EntityUIStateDictionary

    Private exportImageBackColorIsSyncronized As Boolean
    Private lExportImageBackColor As Color
    Private lExportImageUsingAlternateColors As Boolean

    Private lExportImageResolution As Integer

    Private frozenMainTransactor As tMain

    Private lGripStyle As GripStyleClass
    Private helpTopics As List(Of HelpTopic)
    Private lIgnoreSelectionChanged As Boolean

    Private lInvocationQueue As InvocationQueue
    Friend isDebuggerAttached As Boolean
    Private lIsFlushingAllTransactors As Boolean
    Private isHandlingEvent As Boolean
    Private lIsHelpInit As Boolean
    Private isLoaded As Boolean
    Private isReading As Boolean
    Private lIsOpen As Boolean
    Private lIsPanning As Boolean
    Private isReadingGlobalSettings As Boolean
    Private labelCoordinates As TextObject
    Private labelDiagnostics As TextObject
    Private lLabelStatus As TextObject
    Private lLabelTracking As TextObject
    Private lLayerDictionary As LayerDictionary
    Private lLayoutDictionary As LayoutDictionary
    Private layerOverrides As Dictionary(Of ILayerColorOverride, String)

    Private lLineStyleScale As Single

    Private lLengthFormatDimensionDefault As LengthFormat
    Private lLengthFormatTracking As LengthFormat

    Private lLengthUnits As Units
    Private lMainTransactor As tMain
    Private lMaskTransparency As Integer
    ''' <summary>
    ''' Bounds on the view scale factor, a range from 0.0001 to 10.
    ''' </summary>
    Public Const MaxViewScaleFactor As Double = 10.0#
    Public Const MinViewScaleFactor As Double = 0.0001

    Friend mouseHoverTimer As System.Timers.Timer

    Private oldParent As Control
    Private oldViewLimit As BoxAligned
    Private panningBasePoint As PointF

    Private lPasteImageScale As Double
    Private lPasteOverwriteBlockDefinitions As Boolean
    Private lPasteOverwriteLayerDefinitions As Boolean
    Private lPreviouslySelectedEntities As List(Of eEntity)
    Private lPreviouslySelectedGrips As List(Of Grip)

    Private printAreaPen As Pen
    Private lPrintBackColor As Color
    Private lPrintUsingAlternateColors As Boolean
    Private lRenderTextPlainUI As Boolean
    Private lRoundingDistance As Double
    Private lSelectedGrips As GripSelection
    Private lSelectedEntities As UniqueList(Of eEntity)

    Private lSelector As tSelector
    Private lShowOrigin As Boolean
    Private stringFormatForMeasuring As StringFormat
    Private lSuppressUndo As Boolean
    Private lTextStyleDictionary As TextStyleDictionary

    Private lThinLines As Boolean

    Private transactionLog As Stack(Of String)
    Private lToolStrip As ToolStrip
    Private lUndoStack As UndoStack

    Private lViewAngle As Double
    Private lWCS_PCSScaleFactor As Double
    Private lAllowRefresh As Boolean
    Private isRefreshing As Boolean
    Private lRegenMonitor As RegenMonitorClass
    Private lSuppressDraw As Boolean
    Private suppressDrawInternal As Boolean
    Private isCreatingBuffers As Boolean
    Protected isBringingFront As Boolean

    Private rgnTmr As System.Timers.Timer
    Private rgnQueued As Boolean

    Private toolStripButtons As System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of ToolStripButton))

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Creates the registries, lists, formats and defaults that Init relies on, then calls Init.
    ''' Drawing units default to inches, shown as feet and inches.
    ''' </summary>
    Public Sub New()
        isDebuggerAttached = Debugger.IsAttached
        editorTypeDictonary = New Dictionary(Of Type, EditorBase)
        editorList = New List(Of EditorBase)
        entityClassRegistryByIOIndex = New List(Of eEntity.cEntity)
        entityClassRegistryByName = New Dictionary(Of String, eEntity.cEntity)
        entityClassRegistryBycType = New Dictionary(Of Type, eEntity.cEntity)
        entityClassRegistryByeType = New Dictionary(Of Type, eEntity.cEntity)
        lCommandRegistry = New Dictionary(Of String, ItCommand)
        lCustomPropertySets = New Dictionary(Of String, CustomPropertySet)
        lCrossSectionProviders = New Dictionary(Of Integer, CrossSectionProvider)
        layerOverrides = New Dictionary(Of ILayerColorOverride, String)
        toolStripButtons = New System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of ToolStripButton))
        docSettingsPostDictLst = New List(Of String)
        docSettingsPreDictLst = New List(Of String)
        globalSettingsNames = New List(Of String)
        lSelectedEntities = New UniqueList(Of eEntity)
        lSelectedGrips = New GripSelection
        lPreviouslySelectedEntities = New List(Of eEntity)
        lPreviouslySelectedGrips = New List(Of Grip)
        transactionLog = New Stack(Of String)
        oldViewLimit = New BoxAligned
        ' The pen takes ForeColor as it is now, before Init assigns ForeColor from DisplayColors,
        ' so it gets the panel's default color.
        printAreaPen = New Pen(ForeColor)
        lLengthUnits = Units.GetUnits("in")
        lLengthFormatDimensionDefault = New LengthFormat(Me, LengthFormat.UnitsTypeEnum.ft_in, LengthFormat.FormatTypeEnum.Auto, 16, True)
        lLengthFormatTracking = New LengthFormat(Me, LengthFormat.UnitsTypeEnum.ft_in, LengthFormat.FormatTypeEnum.Auto, 16, True)
        lAngleFormatDimensionDefault = New AngleFormat(AngleFormat.UnitsTypeEnum.Degrees, 2, True)
        lAngleFormatTracking = New AngleFormat(AngleFormat.UnitsTypeEnum.Degrees, 2, True)
        lDisplayColors = New ColorSet(Color.White, Color.Black, Color.Black, Color.White)
        lGripStyle = New GripStyleClass
        lRegenMonitor = New RegenMonitorClass(Me)
        lBufferedGraphicsContext = New BufferedGraphicsContext
        lConsole = New TextBoxConsole(Me)
        labelDiagnostics = New TextObject(New MainClassLibrary.TextStyle("Courier New", 12.0F))
        lClipBitmap = True
        lClipMetafile = True
        lEMFType = Imaging.EmfType.EmfPlusDual
        lExportImageResolution = 300
        lExportImageBackColor = Color.White
        lPrintBackColor = Color.White
        lPasteImageScale = 1.0
        lRoundingDistance = 1.0
        lMaskTransparency = 50
        ' Called last because Init uses every collection and default created above. Init is
        ' Overridable and called from the constructor, so an override runs before a derived
        ' class's own constructor body and field initializers.
        Init()
    End Sub

    Protected Overridable Sub Init()
        ' Each call receives one of the name lists allocated in New, so those lists must exist
        ' before Init runs.
        RequestGlobalPropertyNames(globalSettingsNames)
        RequestPostDictPropertyNames(docSettingsPostDictLst)
        RequestPreDictPropertyNames(docSettingsPreDictLst)
        ' Undo and drawing stay suppressed through all of setup and are cleared only after
        ' isLoaded is set. Size changes, dictionary creation and settings reads therefore happen
        ' with both off.
        lSuppressUndo = True
        lSuppressDraw = True
        Me.Height = 1000
        Me.Width = 1000
        Me.SetStyle(ControlStyles.UserPaint, False)
        lConsole.Visible = True
        lConsole.Enabled = True
        lConsole.BorderStyle = BorderStyle.None
        lConsole.Dock = DockStyle.Bottom
        lConsole.Font = New Font("Courier New", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        Me.Controls.Add(lConsole)
        ' The console is docked at the bottom, so the drawing area is the panel height minus the
        ' console height. For example, a 20 pixel console in the 1000 pixel panel leaves 980.
        drawingAreaHeight = Me.Height - lConsole.Height
        lInvocationQueue = New InvocationQueue(Me)
        lUndoStack = New UndoStack(Me)
        Me.LayoutDictionary = New LayoutDictionary(Me)
        ' A typographic format omits the extra padding of the default format, so measured text
        ' widths are tight.
        stringFormatForMeasuring = DirectCast(StringFormat.GenericTypographic.Clone(), StringFormat)
        lCursorCP = New CadPanelCursor(Me)
        lCursorCP.Init()
        lCursorCP.AngleConstraint.Interval = 15.0F
        lCursorCP.AngleConstraint.Active = False
        lCursorCP.SnapConstraint.Active = False
        lSelector = New tSelector(Me)
        lLabelStatus = New TextObject(New MainClassLibrary.TextStyle("Courier New", 12.0F))
        ' The coordinate and tracking labels below share one anchor, 25 pixels left of Right and
        ' 40 above Bottom, aligned bottom-right.
        lLabelStatus.Anchor = New PointF(0, MyBase.DisplayRectangle.Bottom - 40)
        lLabelStatus.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        labelCoordinates = New TextObject(New MainClassLibrary.TextStyle("Courier New", 12.0F))
        labelCoordinates.Anchor = New PointF(Me.Right - 25, Me.Bottom - 40)
        labelCoordinates.Alignment = MainClassLibrary.Alignment.BottomRight
        labelCoordinates.Text = "Coordinates"
        lLabelTracking = New TextObject(New MainClassLibrary.TextStyle("Courier New", 12.0F))
        lLabelTracking.Anchor = New PointF(Me.Right - 25, Me.Bottom - 40)
        lLabelTracking.Alignment = MainClassLibrary.Alignment.BottomRight
        lLabelTracking.Text = ""
        ' The pool is sized to the whole screen before CreateBuffers allocates the drawing
        ' buffers.
        lBufferedGraphicsContext.MaximumBuffer = My.Computer.Screen.Bounds.Size
        CreateBuffers()
        Me.BackColor = DisplayColors.BackColor
        Me.ForeColor = DisplayColors.ForeColor
        lMainTransactor = New tMain(Me)
        ' The main transactor starts an open transaction with all-null arguments and becomes the
        ' current transactor.
        lMainTransactor.BeginTransaction(New TransactionArgs(Nothing, Nothing, Nothing))
        lCurrentTransactor = lMainTransactor
        lBlockDictionary = New BlockDictionary(Me)
        lEntityUIStateDictionary = New EntityUIStateDictionary(Me)
        lLayerDictionary = New LayerDictionary(Me)
        lTextStyleDictionary = New TextStyleDictionary(Me)
        lLayerDictionary = New LayerDictionary(Me)
        ' The current layer, text style and UI state are each dictionary's DefaultItem, so these
        ' lines must follow the dictionary constructors above.
        lCurrentLayer = lLayerDictionary.DefaultItem
        lCurrentTextStyle = lTextStyleDictionary.DefaultItem
        lCurrentEntityUIState = lEntityUIStateDictionary.DefaultItem
        ' Keys 0 and 1 match CrossSectionProvider_AISC and CrossSectionProvider_Wood. Adding a key
        ' that is already present throws, so Init must run only once per instance.
        lCrossSectionProviders.Add(0, New CrossSectionProviderAISC(Me))
        lCrossSectionProviders.Add(1, New CrossSectionProviderWood(Me))
        InitToolStrip()
        ' Handlers are attached only after every source object exists. The grip style and cursor
        ' report through ChildGlobalSetting_Changed, and all four angle and length formats report
        ' through DimensionStyle_Changed.
        AddHandler lConsole.CommandIssued, AddressOf Console_CommandIssued
        AddHandler lGripStyle.Changed, AddressOf ChildGlobalSetting_Changed
        AddHandler lCursorCP.Changed, AddressOf ChildGlobalSetting_Changed
        AddHandler lBlockDictionary.Closed, AddressOf Dictionary_Closed
        AddHandler lLayerDictionary.Closed, AddressOf Dictionary_Closed
        AddHandler lTextStyleDictionary.Closed, AddressOf Dictionary_Closed
        AddHandler lEntityUIStateDictionary.Closed, AddressOf EntityUIStates_Closed
        AddHandler lAngleFormatDimensionDefault.Changed, AddressOf DimensionStyle_Changed
        AddHandler lAngleFormatTracking.Changed, AddressOf DimensionStyle_Changed
        AddHandler lLengthFormatDimensionDefault.Changed, AddressOf DimensionStyle_Changed
        AddHandler lLengthFormatTracking.Changed, AddressOf DimensionStyle_Changed
        ' Entity classes are registered, then global settings are read, then the annotation style
        ' is created, all before isLoaded becomes True.
        RegisterDefaultEntityClasses()
        ReadGlobalSettings(Me)
        lAnnotationStyle = New AnnotationStyle(Me)
        isLoaded = True
        lSuppressUndo = False
        lSuppressDraw = False
        ' Fires once, 400 ms after each start, because AutoReset is False. System.Timers.Timer
        ' raises Elapsed on a thread-pool thread unless a synchronizing object is set.
        mouseHoverTimer = New System.Timers.Timer()
        mouseHoverTimer.Interval = 400
        mouseHoverTimer.AutoReset = False
        AddHandler mouseHoverTimer.Elapsed, AddressOf mouseHoverTimer_Elapsed
    End Sub

#End Region

#Region "Editor Management"

    ''' <summary>
    ''' Created on first access and again whenever the previous instance was disposed, as happens
    ''' when a form is closed. Each editor property below follows the same pattern.
    ''' </summary>
    Public ReadOnly Property BlockDictionaryEditor As BlockDictionaryEditor
        Get
            If lBlockDictionaryEditor Is Nothing OrElse lBlockDictionaryEditor.IsDisposed Then
                lBlockDictionaryEditor = New BlockDictionaryEditor(Me)
            End If
            Return lBlockDictionaryEditor
        End Get
    End Property

    ''' <summary>
    ''' Overridable, so a derived panel can return a different options editor.
    ''' </summary>
    Public Overridable ReadOnly Property CadPanelOptionsEditor As CadPanelOptionsEditor
        Get
            If lCadPanelOptionsEditor Is Nothing OrElse lCadPanelOptionsEditor.IsDisposed Then
                lCadPanelOptionsEditor = New CadPanelOptionsEditor(Me)
            End If
            Return lCadPanelOptionsEditor
        End Get
    End Property

    Public ReadOnly Property EntityEditor As EntityEditor
        Get
            If lEntityEditor Is Nothing OrElse lEntityEditor.IsDisposed Then
                lEntityEditor = New EntityEditor(Me)
            End If
            Return lEntityEditor
        End Get
    End Property

    Public ReadOnly Property FindReplaceEditor As FindReplaceEditor
        Get
            If lFindReplaceEditor Is Nothing OrElse lFindReplaceEditor.IsDisposed Then
                lFindReplaceEditor = New FindReplaceEditor(Me)
            End If
            Return lFindReplaceEditor
        End Get
    End Property

    Public ReadOnly Property LayerEditor As LayerEditor
        Get
            If lLayerEditor Is Nothing OrElse lLayerEditor.IsDisposed Then
                lLayerEditor = New LayerEditor(Me)
            End If
            Return lLayerEditor
        End Get
    End Property

    Public ReadOnly Property LayoutEditor As LayoutEditor
        Get
            If lLayoutEditor Is Nothing OrElse lLayoutEditor.IsDisposed Then
                lLayoutEditor = New LayoutEditor(Me)
            End If
            Return lLayoutEditor
        End Get
    End Property

    Public ReadOnly Property TextStyleEditor As TextStyleEditor
        Get
            If lTextStyleEditor Is Nothing OrElse lTextStyleEditor.IsDisposed Then
                lTextStyleEditor = New TextStyleEditor(Me)
            End If
            Return lTextStyleEditor
        End Get
    End Property

    ''' <summary>
    ''' Affects only editors currently in editorList. Editors that were created but are not shown
    ''' keep their Enabled state.
    ''' </summary>
    Friend Sub DisableEditors()
        Dim editor As EditorBase
        For Each editor In editorList
            editor.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Compares exact runtime types with Is, so a derived editor type does not match a query for
    ''' its base type. Only shown editors are searched.
    ''' </summary>
    Public Function IsEditorShowing(tp As Type) As Boolean
        For Each editor As EditorBase In editorList
            If tp Is editor.GetType() Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Sub EnableEditors()
        Dim editor As EditorBase
        For Each editor In editorList
            editor.Enabled = True
        Next
    End Sub

    Public Function GetMaxEditorHeight() As Integer
        ' With the panel at Top 0 and Height 1000, Init anchors labelCoordinates at Y 960, so
        ' editors may be at most 945 pixels tall.
        Return CInt(labelCoordinates.Anchor.Y - 15.0F)
    End Function

    ''' <summary>
    ''' Sums the toolstrip width and the width of every shown editor. For example, a 30 pixel
    ''' toolstrip and editors of 200 and 250 give 480.
    ''' </summary>
    Public Function GetWidthOfEditors() As Integer
        Dim totalWidth As Integer
        If lToolStrip IsNot Nothing Then
            totalWidth += lToolStrip.Width
        End If
        Dim editor As EditorBase
        For Each editor In editorList
            totalWidth += editor.Width
        Next
        Return totalWidth
    End Function

    ''' <summary>
    ''' Returns the x position where the next editor's right edge goes. With client right 1000 and a
    ''' 30 pixel toolstrip, an empty list gives 970. If a 200 pixel editor already sits at 770, the
    ''' result is 770.
    ''' </summary>
    Public Function GetEditorLeft() As Integer
        Dim editorLeft As Integer = Me.ClientRectangle.Right
        If lToolStrip IsNot Nothing Then
            editorLeft -= lToolStrip.Width
        End If
        If editorList.Count > 0 Then
            editorLeft = editorList.Last().Left
        End If
        Return editorLeft
    End Function

    ''' <summary>
    ''' Both public variants pass False, so the view limit is reset after hiding.
    ''' </summary>
    Friend Sub HideAllEditors()
        HideAllEditorsInternal(False, Nothing)
    End Sub

    Friend Sub HideAllEditorsExcept(editor As EditorBase)
        HideAllEditorsInternal(False, editor)
    End Sub

    ''' <summary>
    ''' The parameter shadows the field, hence Me. for the field. The loop runs over a snapshot, so
    ''' it survives editorList changing while editors hide. A Nothing exceptEditor hides every
    ''' showing editor.
    ''' </summary>
    Private Sub HideAllEditorsInternal(suppressOnResize As Boolean, exceptEditor As EditorBase)
        Dim editors As EditorBase() = editorList.ToArray()
        Me.suppressOnResize = True
        Dim editor As EditorBase
        For Each editor In editors
            If editor IsNot exceptEditor AndAlso editor.IsShowing Then
                editor.Hide()
            End If
        Next
        Me.suppressOnResize = False
        If Not suppressOnResize Then
            SetViewLimit(lCurrentViewLimit, False)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for an editor that is not shown. Otherwise it removes the editor from both
    ''' tracking structures and from Controls, then closes the gap.
    ''' </summary>
    Friend Sub HideEditor(editor As EditorBase)
        Dim index As Integer
        Dim editorType As Type = editor.GetType()
        index = editorList.IndexOf(editor)
        If index = -1 Then
            Return
        End If
        editorTypeDictonary.Remove(editorType)
        editorList.Remove(editor)
        Me.Controls.Remove(editor)
        Dim editorLeft As Integer = Me.ClientRectangle.Right
        If lToolStrip IsNot Nothing Then
            editorLeft -= lToolStrip.Width
        End If
        ' Each remaining editor from the removed index onward is moved so its right edge meets the
        ' Left of its predecessor, already moved in an earlier pass, or the toolstrip edge at
        ' index 0. With A (200 at 770), B (250 at 520) and C (100 at 420), hiding A moves B to 720
        ' and C to 620.
        For i As Integer = index To editorList.Count - 1
            If i > 0 Then
                editorLeft = editorList(i - 1).Left
            End If
            editorList(i).Left = editorLeft - editorList(i).Width
        Next
        If Not suppressOnResize Then
            SetViewLimit(lCurrentViewLimit, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns without change if an editor of the same runtime type is already shown. Anchoring to
    ''' top and right keeps the editor row against the right edge when the panel resizes.
    ''' </summary>
    Public Sub ShowEditor(editor As EditorBase)
        Dim editorType As Type = editor.GetType()
        If editorTypeDictonary.ContainsKey(editorType) Then
            Return
        End If
        editor.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        editor.Left = GetEditorLeft() - editor.Width
        editor.Name = editorType.Name
        editorTypeDictonary.Add(editor.GetType(), editor)
        editorList.Add(editor, False)
        editor.ForeColor = editor.ForeColor
        editor.BackColor = editor.BackColor
        Me.Controls.Add(editor)
    End Sub

#End Region

End Class
