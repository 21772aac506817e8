' Turns raw mouse positions and console entries on a CadPanel into constrained points for one
' engaged transactor. Mouse moves, clicks and Enter each copy lLocationWCS into
' lConstrainedLocation and apply constraints in a fixed order: double base point or grip, then
' snap, then angle and rounding. SetReturnPointAndAngle then derives lReturnLocation, lReturnAngle
' and lReturnDistance before the transactor's HandleEnteredData is called. Engage must precede
' input handling and Disengage undoes it. Base-point, factor and angle-interval commands suspend
' the engaged transactor in suspendedTransactor, run a helper prompt, and restore it in a callback
' through ResumeTransactor.
Imports MainClassLibrary
Imports System.Math

Public Class CadPanelCursor

#Region "enums"
    ''' <summary>Determines how the <see cref="CadPanelCursor.ReturnAngle">CadPanelCursor.ReturnAngle</see> is calculated.
    ''' By default, the angle is calculated in the domain (-π, π]. </summary>
    Public Enum AngleCalculationHintEnum
        ''' <summary>The angle has real domain (-π, π].</summary>
        PlusOrMinusPi

        ''' <summary>The angle has real domain [0, 2π).</summary>
        ZeroTo2Pi

        ''' <summary>The angle has real domain (-2π, 2π] due to negative input.</summary>
        PlusOrMinus2Pi
    End Enum

    ''' <summary>
    ''' None means BasePoint falls back to the transactor's base point. Single means lBasePoint
    ''' replaces it. Double adds basePoint1, and ApplyDoubleBasePointConstraint intersects
    ''' angle-snapped lines through both points.
    ''' </summary>
    Friend Enum BasePointModeEnum
        None
        [Single]
        [Double]
    End Enum

    ''' <summary>Identifies the cross-hair style used to indicate the mouse cursor location.</summary>
    Public Enum CursorModeEnum
        ''' <summary>Identifies the Default cursor mode.</summary>
        [Default]

        ''' <summary>Same as Default.</summary>
        PickZone = [Default]

        ''' <summary>Identifies cross-hair cursor which only indicates the vertical and horizontal components relative to the panel.</summary>
        CrossHairs

        ''' <summary>Identifies the cross-hair cursor which indicates the vertical and horizontal components relative to the control plus a circular snap zone 
        ''' around the current cursor, which indicates when the cursor can snap to geometry. When the cross hairs are centered inside the snap zone, snap is active. 
        ''' Snap zone radius is set with the <see cref="CadPanelCursor.SnapZoneRadius">CadPanelCursor.SnapZoneRadius</see> property.</summary>
        CrossHairsWithSnapZone

        ''' <summary>
        ''' These modes have no generated icon: SetMode maps them to stock Cursors or to cursors
        ''' built from resource icons.
        ''' </summary>
        Arrow
        Cross
        HandClosed
        HandOpen
        Waiting
        Zoom
        IBeam
        VSplit
        SizeWE

        ''' <summary>Identifies a user-defined <see cref="System.Drawing.Icon">Drawing.Icon</see> assigned to 
        ''' the <see cref="CadPanelCursor.CustomCursorIcon">CadPanelCursor.CustomCursorIcon</see> property.</summary>
        Custom
    End Enum

    ''' <summary>
    ''' Read by InterpretConsoleResponse to decide whether a single typed number is an angle or a
    ''' distance. It applies only while lBasePointMode is None; otherwise a single number is always
    ''' read as a distance.
    ''' </summary>
    Public Enum InterpretModeEnum
        None
        Distance
        Angle
    End Enum

    ''' <summary>
    ''' Error makes the console handler append e.ErrMsg to the status line, and no point reaches the
    ''' transactor. DoMouseEvent always sets PointPicked.
    ''' </summary>
    Public Enum ResponseTypeEnum
        [Error]
        PointPicked
        PointEntered
        Distance
        Angle
    End Enum
#End Region

    ''' <summary>
    ''' Second-stage setup, which must run after the constructor has stored hostPanel. The order
    ''' matters: pen colours are synced before InitializeIcons draws with them; lSnapConstraint
    ''' exists before SetupPopupMenu reads its AllFlags and indexer; the icon handles exist before
    ''' SetMode(Default) looks one up.
    ''' </summary>
    Friend Sub Init()
        lGuidelinePen.DashStyle = Drawing2D.DashStyle.Dot

        SyncPenColors()

        lAngleConstraint = New AngleConstraintClass(hostPanel)
        lSnapConstraint = New SnapConstraint(hostPanel, Me)

        lRoundingConstraint = New RoundingConstraintClass(hostPanel)
        SetupPopupMenu()

        lGripConstraint = New GripConstraint(hostPanel)

        ' Factor prompt for the Factored Distance command. The validation rules accept only values
        ' strictly greater than zero.
        lGetFactor = New tGetNumber(hostPanel)
        lGetFactor.StatusMessage = "Factored distance between points: "
        lGetFactor.ConsolePrompt = "Input factor: "
        lGetFactor.ValidationRules.Minimum = 0
        lGetFactor.ValidationRules.ExclusiveMin = True
        lGetFactor.ValidationRules.UseRange = UseRangeEnum.Minimum

        lGetBasePoint = New tGetPoint(hostPanel)
        ' One tGetPoint instance is reused for every base-point, half-distance and
        ' factored-distance prompt. Its StatusMessage and BasePoint are overwritten before each
        ' use.
        lGetBasePoint.KeepPoints = True

        InitializeIcons()
        SetMode(CursorModeEnum.Default)

        ' One-shot hover timer: with AutoReset off it fires once per Start. CadPanel_MouseMove
        ' stops and restarts it each time the cursor settles on a new snap point.
        hoverTimer = New Timers.Timer
        hoverTimer.AutoReset = False
        hoverTimer.Interval = 50000

        AddHandler hostPanel.BackColorChanged, AddressOf CadPanel_ColorChanged
        AddHandler hostPanel.ForeColorChanged, AddressOf CadPanel_ColorChanged

        AddHandler hoverTimer.Elapsed, AddressOf hoverTimer_Elapsed

    End Sub

#Region "constructor"
    ''' <summary>
    ''' Stores the panel only. Everything that needs the panel's state is deferred to Init.
    ''' </summary>
    Friend Sub New(ByVal cp As CadPanel)
        hostPanel = cp
    End Sub
#End Region

#Region "events"
    Public Event Changed As ObjectChangedEventHandler

    ''' <summary>
    ''' Raised for this cursor's own settings and, through hostPanel.CursorCP, by the nested
    ''' constraint classes and the snap constraint. In those cases the args carry the constraint as
    ''' the changed object.
    ''' </summary>
    Protected Overridable Sub OnChanged(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub
#End Region

#Region "Mouse Cursor"
    Private hostPanel As CadPanel

    ''' <summary>Gets the mouse cursor location in PCS coordinates.</summary>
    Public Property LocationPCS As PointF
        Get
            Return lLocationPCS
        End Get
        Friend Set(value As PointF)
            ' Setting the PCS location also refreshes lLocationWCS in place, so both coordinate
            ' forms always describe the same cursor position. Every constraint pass starts from
            ' lLocationWCS.
            lLocationPCS = value
            Vector2d.Assign(hostPanel.FromPCS(value.X, value.Y), lLocationWCS)
        End Set
    End Property
    Private lLocationPCS As PointF

    ''' <summary>Gets the mouse cursor location in WCS coordinates.</summary>
    Public ReadOnly Property LocationWCS As Vector2d
        Get
            Return lLocationWCS.Clone
        End Get
    End Property
    Private lLocationWCS As New Vector2d

    Private lTrackingVector As Vector2d
#End Region

#Region "cursor icons"
    ''' <summary>
    ''' Holds one icon handle per generated cursor mode (Default, CrossHairs and
    ''' CrossHairsWithSnapZone). InitializeIcons destroys a stored handle before replacing it, so
    ''' regeneration does not leak icon handles.
    ''' </summary>
    Private cursorIconHandles As New Dictionary(Of CursorModeEnum, IntPtr)
    ''' <summary>Gets the cross-hair style used to indicate the mouse cursor location. 
    ''' When the CursorMode is specified, the cursor icons are automatically regenerated.</summary>
    Public ReadOnly Property CursorMode As CursorModeEnum
        Get
            Return lCursorMode
        End Get

    End Property
    Private lCursorMode As CursorModeEnum = CursorModeEnum.Default

    ''' <summary>
    ''' Both colours are overwritten by SyncPenColors from the panel's ForeColor and BackColor. The
    ''' LightBlue values only exist until Init runs.
    ''' </summary>
    Private cursorForePen As New Pen(Color.LightBlue, 1)
    Private cursorBackBrush As New SolidBrush(Color.LightBlue)

    ''' <summary>Gets or sets the user-defined cross-hair style used to indicate the mouse cursor location.</summary>
    Public Property CustomCursorIcon As Icon
        Get
            Return lCustomCursorIcon
        End Get

        Set(ByVal value As Icon)
            lCustomCursorIcon = value
            ' Reapplies the mode so that a new icon takes effect at once when the custom cursor is
            ' already showing.
            If lCursorMode = CursorModeEnum.Custom Then SetMode(CursorModeEnum.Custom)
        End Set

    End Property
    Private lCustomCursorIcon As Icon

#End Region

#Region "guidelines"
    ''' <summary>Gets/sets a boolean value indicating whether the guide lines should be active.
    ''' <para>When active, the guidelines are drawn in the <see cref="GuidelinePen">Guideline Pen</see>, with the color of the <see cref="System.Windows.Forms.Control.ForeColor"/>
    ''' of the CadPanel, the width = 1, and the style is <see cref="Drawing2D.DashStyle.Dot"/>, and the Opacity set to <see cref="GuidelineOpacity"/>.</para></summary>
    Public Property DrawGuidelines As Boolean
        Get
            Return lDrawGuidelines
        End Get
        Set(value As Boolean)
            If lDrawGuidelines = value Then Exit Property
            lDrawGuidelines = value
            OnChanged(New ObjectChangedEventArgs(Me, "DrawGuidelines"))
        End Set
    End Property
    Private lDrawGuidelines As Boolean = True

    Friend ReadOnly Property GuidelinePen As Pen
        Get
            Return lGuidelinePen
        End Get
    End Property
    Private lGuidelinePen As New Pen(Color1.ShiftLuminescence(Color.LightBlue, 0, 30))

    Private polarPen As New Pen(Color1.ShiftLuminescence(Color.LightBlue, 0, 200))
    ''' <summary>
    ''' A percentage (0–100) that SyncPenColors turns into the alpha of the guideline, tracking and
    ''' polar pens.
    ''' </summary>
    Private lGuidelineOpacity As Byte = 20
#End Region

#Region "cursor zones"
    ''' <summary>Gets/sets the pick zone size of the mouse cursor as measured in pixels from the center of the pick zone to the its circular perimeter.
    ''' <para>When set, this also redraws the cross-hair icons used to indicate the cursor location on the panel.</para></summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 1, 20)>
    Public Property PickZoneRadius As Integer
        Get
            Return lPickZoneRadius
        End Get
        Set(value As Integer)
            If lPickZoneRadius = value Then Exit Property
            lPickZoneRadius = value
            InitializeIcons()
            OnChanged(New ObjectChangedEventArgs(Me, "PickZoneRadius"))
        End Set
    End Property
    Private lPickZoneRadius As Integer = 4

    ''' <summary>Gets the pick zone size of the mouse cursor as measured in WCS coordinates
    ''' from the center of the pick zone to the its circular perimeter.</summary>
    Public ReadOnly Property PickZoneRadiusWCS As Double
        Get
            ' Converts the pixel radius into world units. For example, 4 px at a scale factor of
            ' 0.5 WCS units per pixel gives 2.0, which is the pick tolerance in drawing units.
            Return lPickZoneRadius * hostPanel.WCS_PCSScaleFactor
        End Get
    End Property

    ''' <summary>Gets/sets the snap zone size of the mouse cursor as measured in pixels from the center of the snap zone to the its circular perimeter.
    ''' <para>When set, this also redraws the cross-hair icons used to indicate the cursor location on the panel.</para></summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 1, 20)>
    Public Property SnapZoneRadius As Integer
        Get
            Return lSnapZoneRadius
        End Get
        Set(value As Integer)
            If lSnapZoneRadius = value Then Exit Property
            lSnapZoneRadius = value
            InitializeIcons()
            OnChanged(New ObjectChangedEventArgs(Me, "SnapZoneRadius"))
        End Set
    End Property
    Private lSnapZoneRadius As Integer = 7

    ''' <summary>Gets the snap zone size of the mouse cursor as measured in WCS coordinates
    ''' from the center of the snap zone to the its circular perimeter.</summary>
    Public ReadOnly Property SnapZoneRadiusWCS As Double
        Get
            ' Converts the pixel radius through the panel's FromPCS overload for a single length
            ' rather than through WCS_PCSScaleFactor.
            Return hostPanel.FromPCS(CSng(lSnapZoneRadius))
        End Get
    End Property
#End Region

#Region "custom pens"
    Friend ReadOnly Property TrackingPen As Pen
        Get
            Return lTrackingPen
        End Get
    End Property
    Private lTrackingPen As New Pen(Color1.ShiftLuminescence(Color.LightBlue, 0, 200))

#End Region

#Region "color change handling"
    ''' <summary>
    ''' Fired by both BackColor and ForeColor changes. Pens are re-tinted before the icons are
    ''' redrawn, because the icon bitmaps are painted with cursorForePen and cursorBackBrush.
    ''' </summary>
    Private Sub CadPanel_ColorChanged(sender As Object, e As EventArgs)
        SyncPenColors()
        InitializeIcons()

    End Sub
#End Region

#Region "cursor icons"
    ''' <summary>
    ''' Rebuilds the three generated cross-hair icons from the current zone radii and colours. Each
    ''' bitmap is 2×width square, with the cross-hair lines meeting at (diameter, diameter).
    ''' Example: a pick radius of 4 gives diameter 8 and width 8, so a 16×16 bitmap. It has a
    ''' translucent 12×12 disc inset by 2 px and an 8 px circle at (4,4), and the lines cross at its
    ''' centre (8,8).
    ''' </summary>
    Private Sub InitializeIcons()
        Dim diameter, radius, width As Single
        Dim iconBMAP As Bitmap
        Dim gr As Graphics
        Dim needsUpdate As Boolean

        Dim list1 As CursorModeEnum() = {CursorModeEnum.CrossHairs, CursorModeEnum.CrossHairsWithSnapZone, CursorModeEnum.Default}
        For Each c As CursorModeEnum In list1

            ' If the mode currently on screen is among those being rebuilt, the panel cursor must
            ' be recreated from the new handle at the end. Otherwise it would keep the destroyed
            ' one.
            If c = lCursorMode Then needsUpdate = True

            If cursorIconHandles.ContainsKey(c) Then
                IO1.ImageInfo.DestroyIcon(cursorIconHandles(c))
                cursorIconHandles.Remove(c)
            End If

            Select Case c
                Case CursorModeEnum.CrossHairsWithSnapZone
                    diameter = lSnapZoneRadius * 2
                    radius = lSnapZoneRadius
                    ' Max(diameter, radius) is always the diameter here, so the bitmap side is
                    ' twice the zone diameter. For the default snap radius of 7 this gives a 28×28
                    ' icon.
                    width = Max(diameter, radius)

                Case CursorModeEnum.Default
                    diameter = lPickZoneRadius * 2
                    radius = lPickZoneRadius
                    width = Max(diameter, radius)

                ' Plain cross-hairs use the pick radius only for size and draw no circle, so the
                ' radius variable is not set in this case.
                Case CursorModeEnum.CrossHairs
                    diameter = lPickZoneRadius * 2
                    width = diameter


                Case Else : Exit Sub
            End Select
            ' The bitmap takes the panel's Graphics resolution, so the icon matches the screen it
            ' is shown on.
            Using panelGr As Graphics = hostPanel.CreateGraphics
                iconBMAP = New Bitmap(CInt(2 * width), CInt(2 * width), panelGr)
            End Using
            gr = Graphics.FromImage(iconBMAP)
            Try
                gr.Clear(Color.Transparent)
                gr.FillEllipse(cursorBackBrush, 2, 2, (2 * width) - 4, (2 * width) - 4)
                If c <> CursorModeEnum.CrossHairs Then
                    gr.DrawEllipse(cursorForePen, diameter - radius, diameter - radius, 2 * radius, 2 * radius)
                End If
                gr.DrawLine(cursorForePen, 0, diameter, 2 * diameter, diameter)
                gr.DrawLine(cursorForePen, diameter, 0, diameter, 2 * diameter)
            Finally
                If gr IsNot Nothing Then DirectCast(gr, IDisposable).Dispose()
            End Try
            ' GetHicon creates an icon handle that outlives the bitmap. The bitmap is disposed
            ' right away, and the handle is destroyed on the next regeneration.
            cursorIconHandles.Add(c, iconBMAP.GetHicon)
            iconBMAP.Dispose()
        Next

        ' Reapplied after the loop so the new handle is used for the visible cursor.
        If needsUpdate Then SetMode(lCursorMode)

    End Sub

    ''' <summary>Sets the current cross-hair style used to indicate the mouse cursor location. 
    ''' When the CursorMode is specified, the cursor icons are automatically regenerated.</summary>
    ''' <seealso cref="PickZoneRadius"/>
    Public Sub SetMode(ByVal mode As CursorModeEnum)
        lCursorMode = mode
        Select Case mode
            Case CursorModeEnum.Custom
                lWindowsCursor = New Cursor(lCustomCursorIcon.Handle)
            Case CursorModeEnum.Cross
                lWindowsCursor = Cursors.Cross
            Case CursorModeEnum.HandClosed
                lWindowsCursor = New Cursor(My.Resources.HandClose.Handle)
            Case CursorModeEnum.HandOpen
                lWindowsCursor = New Cursor(My.Resources.HandOpen.Handle)
            Case CursorModeEnum.IBeam
                lWindowsCursor = Cursors.IBeam
            Case CursorModeEnum.Arrow
                lWindowsCursor = Cursors.Arrow
            Case CursorModeEnum.Waiting
                lWindowsCursor = Cursors.WaitCursor
            Case CursorModeEnum.SizeWE
                lWindowsCursor = Cursors.SizeWE
            Case CursorModeEnum.VSplit
                lWindowsCursor = Cursors.VSplit
            Case CursorModeEnum.Zoom
                lWindowsCursor = New Cursor(My.Resources.Zoom2.Handle)
            Case Else
                lWindowsCursor = New Cursor(cursorIconHandles(mode))
        End Select
        hostPanel.Cursor = lWindowsCursor
    End Sub
    Private lWindowsCursor As Cursor



    ''' <summary>
    ''' Derives every overlay colour from the panel colours and GuidelineOpacity. At opacity 20: the
    ''' guideline alpha is 0.2×255 = 51, the tracking alpha is min(1, 0.4)×255 = 102, and the polar
    ''' alpha is 20/300×255 = 17. At 100 these are 255, 255 (capped) and 85. Values above 100 would
    ''' push the first conversion past the Byte range.
    ''' </summary>
    Private Sub SyncPenColors()
        ' The cursor disc uses a fixed alpha of 100 over the panel background, so the geometry
        ' under the cursor stays visible.
        cursorBackBrush.Color = Color.FromArgb(100, hostPanel.BackColor)
        cursorForePen.Color = hostPanel.ForeColor

        Dim alpha As Byte = CByte((lGuidelineOpacity / 100.0F) * 255)
        lGuidelinePen.Color = Color.FromArgb(alpha, hostPanel.ForeColor)

        alpha = CByte((Min(1, lGuidelineOpacity / 50.0F)) * 255)
        lTrackingPen.Color = Color.FromArgb(alpha, hostPanel.ForeColor)

        alpha = CByte((lGuidelineOpacity / 300.0F) * 255)
        polarPen.Color = Color.FromArgb(alpha, hostPanel.ForeColor)
    End Sub

    ''' <summary>Gets/sets the guideline opacity.
    ''' When <see cref="DrawGuidelines">DrawGuidlines</see> is true, violating guidelines are drawn, and the opacity of these drawn guide lines is 
    ''' determined by this value. </summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 0, 100)>
    Public Property GuidelineOpacity As Byte
        Get
            Return lGuidelineOpacity
        End Get
        Set(ByVal value As Byte)
            ' Equal values return early, so Changed is raised only on a real change.
            If lGuidelineOpacity = value Then Exit Property
            lGuidelineOpacity = value
            SyncPenColors()
            OnChanged(New ObjectChangedEventArgs(Me, "GuidelineOpacity"))
        End Set
    End Property

#End Region

#Region "angle constraint"
    ''' <summary>Determines how the <see cref="ReturnAngle">CadPanelCursor.ReturnAngle</see> is calculated.
    ''' By default, the angle is calculated in <see cref="AngleCalculationHintEnum">the domain (-π, π]</see> </summary>
    Public Property AngleCalculationHint As AngleCalculationHintEnum
        Get
            Return lAngleCalculationHint
        End Get
        Set(value As AngleCalculationHintEnum)
            lAngleCalculationHint = value
        End Set
    End Property
    Private lAngleCalculationHint As AngleCalculationHintEnum = AngleCalculationHintEnum.PlusOrMinusPi

    ''' <summary>Gets the angle constraint instance.</summary>
    ''' <seealso cref="AngleConstraintClass"/>
    Public ReadOnly Property AngleConstraint As AngleConstraintClass
        Get
            Return lAngleConstraint
        End Get
    End Property
    Private lAngleConstraint As AngleConstraintClass

#End Region

#Region "base point constraint"
    ''' <summary>Gets the base point of a distance transaction. If there isn't a transaction underway, the return value is Nothing.
    ''' </summary>
    Private ReadOnly Property BasePoint As Vector2d
        Get
            If lBasePointMode = BasePointModeEnum.None Then
                If lTransactor Is Nothing Then Return Nothing
                Return lTransactor.BasePoint
            Else
                Return lBasePoint
            End If
        End Get
    End Property
    Private lBasePoint As Vector2d

    Friend ReadOnly Property BasePointMode As BasePointModeEnum
        Get
            Return lBasePointMode
        End Get
    End Property
    Private lBasePointMode As BasePointModeEnum


    ''' <summary>Gets the return point with all constraints applied.
    ''' </summary>
    Public ReadOnly Property ConstrainedLocation As Vector2d
        Get
            Return lConstrainedLocation.Clone
        End Get
    End Property
    ''' <summary>
    ''' A reused scratch vector. Each mouse move, click and console entry first resets it to
    ''' lLocationWCS, and the constraint methods then modify it in place.
    ''' </summary>
    Private lConstrainedLocation As New Vector2d

#End Region

#Region "hover base point"
    <NumericValidationAttributes(UseRangeEnum.Minimum, 100, 1)>
    Public Property HoverBasePointInterval As Integer
        Get
            ' The interval is in milliseconds and goes straight to the hover timer, which must
            ' already exist (it is created in Init).
            Return CInt(hoverTimer.Interval)
        End Get
        Set(ByVal value As Integer)
            hoverTimer.Interval = value
        End Set
    End Property
#End Region

#Region "interpret mode"
    Public Property InterpretMode As InterpretModeEnum
        Get
            Return lInterpretMode
        End Get
        Set(value As InterpretModeEnum)
            lInterpretMode = value
        End Set
    End Property
    Private lInterpretMode As InterpretModeEnum
#End Region

#Region "Engage & Disengage"
    Public ReadOnly Property IsEngaged As Boolean
        Get
            Return lIsEngaged
        End Get
    End Property
    Private lIsEngaged As Boolean

    ''' <summary>Engages the cursor for a transactor.</summary>
    ''' <param name="t">Transactor requesting the engagement.</param>
    Friend Sub Engage(ByVal t As tTransactorConstrained)

        If lIsEngaged Then Throw New Exception("already engaged; disengage first.")
        lTransactor = t

        CadPanel_MouseMove(Nothing, Nothing)

        AddHandler hostPanel.ConsoleCommandIssued, AddressOf CadPanelConsole_CommandIssued
        AddHandler hostPanel.Console.ProcessingMessage, AddressOf CadPanelConsole_ProcessingMessage
        AddHandler hostPanel.MouseDown, AddressOf CadPanel_MouseDown
        AddHandler hostPanel.MouseMove, AddressOf CadPanel_MouseMove
        If hostPanel.DownAndDragMode Then AddHandler hostPanel.MouseUp, AddressOf CadPanel_MouseUp

        AddHandler lSnapConstraint.ActiveStateChanged, AddressOf SnapConstraint_ActiveStateChanged
        lTransactor.SetCursor()
        lIsEngaged = True
    End Sub

    ''' <summary>Disengages the cursor from a transactor.</summary>
    ''' <param name="t">Transactor requesting the disengagement.</param>
    Friend Sub Disengage(ByVal t As tTransactorConstrained)
        ' Calls from any transactor other than the engaged one are ignored. When
        ' suspendedTransactor is set, the disengaging transactor is a helper prompt, so base-point
        ' mode is kept for the outer transactor that resumes afterwards. lMouseIsDown is cleared
        ' so the next engagement does not treat a button as still held.
        If t IsNot lTransactor Then Exit Sub
        Me.SnapConstraint.ClearAll()
        lGripConstraint.Clear()
        hostPanel.LabelTracking.Text = ""
        RemoveHandler hostPanel.ConsoleCommandIssued, AddressOf CadPanelConsole_CommandIssued
        RemoveHandler hostPanel.Console.ProcessingMessage, AddressOf CadPanelConsole_ProcessingMessage
        RemoveHandler hostPanel.MouseDown, AddressOf CadPanel_MouseDown
        RemoveHandler hostPanel.MouseMove, AddressOf CadPanel_MouseMove
        If hostPanel.DownAndDragMode Then RemoveHandler hostPanel.MouseUp, AddressOf CadPanel_MouseUp

        RemoveHandler lSnapConstraint.ActiveStateChanged, AddressOf SnapConstraint_ActiveStateChanged
        If suspendedTransactor Is Nothing Then EndBasePointMode()

        lTransactor.SetCursor()
        lTransactor = Nothing
        lMouseIsDown = False
        lIsEngaged = False
    End Sub

#End Region

#Region "get from console"
    ''' <summary>Gets the current Transactor. (Can be Nothing).</summary>
    Friend ReadOnly Property Transactor As tTransactorConstrained
        Get
            Return lTransactor
        End Get
    End Property
    Private lTransactor As tTransactorConstrained

#End Region

#Region "GN interpret"
    ''' <summary>
    ''' If a typed value contains any of these characters, TryInterpretMathExpressionDist evaluates
    ''' it as an arithmetic expression.
    ''' </summary>
    Private Const OpChars As String = "+-*/"
#End Region

#Region "hotkey flags"
    ''' <summary>
    ''' Maps a single uppercase letter to a snap or command flag. SetupPopupMenu fills it from
    ''' menu-item ampersands, and the key handler looks letters up in it while the console is empty.
    ''' Because Dictionary.Add is used, two items with the same shortcut letter would throw during
    ''' setup.
    ''' </summary>
    Private snapCommands As New Dictionary(Of String, SnapFlagsEnum)
#End Region

#Region "Snap"
    Private lSnapConstraint As SnapConstraint

    ''' <summary>Gets the snap constraint instance.</summary>
    Public ReadOnly Property SnapConstraint As SnapConstraint
        Get
            Return lSnapConstraint
        End Get
    End Property

    Private lSnapIfLocked As Boolean
    Public Property SnapIfLocked As Boolean
        Get
            Return lSnapIfLocked
        End Get
        Set(value As Boolean)
            lSnapIfLocked = value
            OnChanged(New ObjectChangedEventArgs(Me, "SnapIfLocked"))
        End Set
    End Property

#End Region

#Region "angle constraint"
    ''' <summary>
    ''' Pulls a point onto the nearest direction from the base point that is a multiple of Interval,
    ''' measured from the panel's ViewAngle. The projection keeps the point's component along that
    ''' direction.
    ''' </summary>
    Public Class AngleConstraintClass

        Private lActive As Boolean
        Public Property Active As Boolean
            Get
                Return lActive
            End Get
            Set(value As Boolean)
                lActive = value
                hostPanel.CursorCP.OnChanged(New ObjectChangedEventArgs(Me, "Active"))
            End Set
        End Property

        Private hostPanel As CadPanel

        Private lInterval As Single = 90
        <UnitsAttribute("°")>
        <NumericValidationAttributes(UseRangeEnum.Both, 10.0, 90)>
        Public Property Interval As Single
            Get
                Return lInterval
            End Get
            Set(value As Single)
                ' Accepts 10 to 90 inclusive. NumberOfAngles is the count of steps in a quarter
                ' turn: 90° gives 1, 45° gives 2, 15° gives 6. A 20° interval gives 4.5, which
                ' CInt rounds to 4.
                If value = lInterval Then Exit Property
                If value >= 10 And value <= 90 Then
                    lInterval = value
                    lIntervalRad = value * PI / 180
                    lNumberOfAngles = CInt(PI / 2 / lIntervalRad)
                Else
                    Throw New Exception("10 < Interval <= 90")
                End If
                hostPanel.CursorCP.OnChanged(New ObjectChangedEventArgs(Me, "Interval"))
            End Set
        End Property

        ''' <summary>
        ''' Kept in step with the 90° default of lInterval and with lNumberOfAngles = 1.
        ''' </summary>
        Private lIntervalRad As Double = PI / 2
        Public ReadOnly Property IntervalRad As Double
            Get
                Return lIntervalRad
            End Get
        End Property

        Private lNumberOfAngles As Integer = 1
        Public ReadOnly Property NumberOfAngles As Integer
            Get
                Return lNumberOfAngles
            End Get
        End Property

        ''' <summary>
        ''' The candidate directions start at the quadrant containing the offset, rotated by
        ''' ViewAngle. NumberOfAngles+1 directions are tested, covering that quarter turn including
        ''' both ends. Example at 45° with base (0,0) and point (2,2.2): the dots are 0.673, 0.999
        ''' and 0.740, so 45° wins. The projection length is 4.2/√2 ≈ 2.97, giving (2.1,2.1).
        ''' </summary>
        Public Sub ApplyConstraint(ByVal pointToConstrain As Vector2d, ByVal basePoint As Vector2d)
            If Not lActive Then Exit Sub
            If basePoint Is Nothing Then Exit Sub

            Dim unitDir, testDir, bestDir As Vector2d
            Dim alpha As Double
            Dim maxDot, dot1 As Double

            Dim v3 As Vector2d = pointToConstrain - basePoint
            testDir = New Vector2d
            bestDir = New Vector2d
            unitDir = Vector2d.UnitVector(v3)
            ' An offset with a zero component already lies on an axis (or on the base point
            ' itself), so the point is left as it is. This also keeps the quadrant tests below
            ' unambiguous.
            If v3(0) * v3(1) = 0 Then Exit Sub
            If v3(0) > 0 AndAlso v3(1) > 0 Then
                alpha = 0.0#
            ElseIf v3(0) < 0 AndAlso v3(1) > 0 Then
                alpha = 1.5707963267948966
            ElseIf v3(0) < 0 AndAlso v3(1) < 0 Then
                alpha = 3.1415926535897931
            ElseIf v3(0) > 0 AndAlso v3(1) < 0 Then
                alpha = 4.71238898038469
            End If
            alpha += hostPanel.ViewAngle
            Dim i As Integer
            For i = 0 To lNumberOfAngles
                testDir.SetValues(Cos(alpha), Sin(alpha))
                dot1 = VectorBase.Dot(unitDir, testDir)
                ' maxDot starts at 0, so only directions within 90° of the offset can win. In the
                ' first quadrant with a 45° interval, (3,1) picks 0° (dot 0.949), which gives
                ' (3,0).
                If maxDot < dot1 Then
                    maxDot = dot1
                    Vector2d.Assign(testDir, bestDir)
                End If
                alpha += lIntervalRad
            Next
            Vector2d.Assign(basePoint + (VectorBase.Dot(v3, bestDir) * bestDir), pointToConstrain)

        End Sub

        Public Sub New(ByVal cp As CadPanel)
            hostPanel = cp
        End Sub

#Region "methods"
        ''' <summary>
        ''' Goes through the Active property so that the Changed event fires on each toggle.
        ''' </summary>
        Friend Sub ToggleActive()
            If [Active] Then
                [Active] = False
            Else
                [Active] = True
            End If
        End Sub
#End Region

    End Class

#End Region

#Region "rounding constraint"
    ''' <summary>Gets the rounding constraint instance.</summary>
    Public ReadOnly Property RoundingConstraint As RoundingConstraintClass
        Get
            Return lRoundingConstraint
        End Get
    End Property

    ''' <summary>
    ''' Snaps the distance from the base point to a multiple of hostPanel.RoundingDistance and keeps
    ''' the direction.
    ''' </summary>
    Public Class RoundingConstraintClass
        Private lActive As Boolean
        Private hostPanel As CadPanel
        Public Property Active As Boolean
            Get
                Return lActive
            End Get
            Set(value As Boolean)
                lActive = value
                hostPanel.CursorCP.OnChanged(New ObjectChangedEventArgs(Me, "Active"))
            End Set
        End Property

        Public Sub ApplyConstraint(ByVal pointToConstrain As Vector2d, ByVal basePoint As Vector2d)
            If Not lActive Then Exit Sub
            If basePoint Is Nothing Then Exit Sub

            Dim v1 As Vector2d = pointToConstrain - basePoint
            Dim dist, distNEW As Double
            dist = VectorBase.Magnitude(v1)
            ' A zero distance returns early, which also avoids dividing by dist below.
            If dist = 0 Then Exit Sub
            ' At least one multiple is kept, so nearby points are not collapsed onto the base.
            ' With a step of 0.5, a distance of 1.3 rounds to 3×0.5 = 1.5, and 0.2 becomes 0.5.
            ' Math.Round uses banker's rounding, so 2.5 multiples become 2.
            distNEW = Max(1, Math.Round(dist / hostPanel.RoundingDistance, 0)) * hostPanel.RoundingDistance
            Vector2d.Assign(basePoint + (v1 * (distNEW / dist)), pointToConstrain)
        End Sub

        Public Sub New(ByVal cp As CadPanel)
            hostPanel = cp
        End Sub

#Region "methods"
        Friend Sub ToggleActive()
            If [Active] Then
                [Active] = False
            Else
                [Active] = True
            End If
        End Sub

#End Region
    End Class
#End Region

#Region "get from console"
    Private lResponseType As ResponseTypeEnum
    ''' <summary>Indicates the type of the <see cref="ConsoleEventArgs.Response">Response</see> entered in the console
    ''' that returned the distance to, or angle of, the current location.</summary>
    Public ReadOnly Property ResponseType As ResponseTypeEnum
        Get
            Return lResponseType
        End Get
    End Property

#Region "values entered in the console"
    <UnitsAttribute("rad")>
    Public ReadOnly Property ReturnAngle As Double
        Get
            Return lReturnAngle
        End Get
    End Property
    Private lReturnAngle As Double

    Public ReadOnly Property ReturnDistance As Double
        Get
            Return lReturnDistance
        End Get
    End Property
    Private lReturnDistance As Double

#End Region

    ''' <summary>
    ''' Handles console input only while a transactor is engaged. The constrained location is reset
    ''' from the raw mouse point first, because both a typed distance and a typed angle take their
    ''' direction from it.
    ''' </summary>
    Private Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        If lTransactor Is Nothing Then Exit Sub

        Vector2d.Assign(lLocationWCS, lConstrainedLocation)

        Select Case e.Control
            Case ConsoleControlEnum.Enter

                'Determine the response
                'interpret typed response
                'Set ReturnLocation

                If e.Response = "" Then

                    If lTransactor.AllowPreviousPoint Then
                        lResponseType = ResponseTypeEnum.PointPicked
                        If lTransactor.HasBasePoint Then
                            Vector2d.Assign(lTransactor.BasePoint, lConstrainedLocation)
                        Else
                            Vector2d.Assign(lPreviousPoint, lConstrainedLocation)
                        End If

                        SetReturnPointAndAngle()

                    Else
                        lTransactor.HandleControlCommand(e)
                        Exit Sub
                    End If

                Else
                    lResponseType = ResponseTypeEnum.Error

                    ' Relative forms ("@dx,dy", bare distances) need an origin. They are
                    ' interpreted against BasePoint only when the transactor is tracking or a
                    ' temporary base point exists. Otherwise only absolute pairs, or an angle or
                    ' distance in the matching InterpretMode, can succeed.
                    If lTransactor.HasTrackingPoint OrElse lBasePointMode <> BasePointModeEnum.None Then

                        lResponseType = InterpretConsoleResponse(e, BasePoint, lConstrainedLocation)

                        Select Case lResponseType
                            ' A typed angle keeps the mouse's reach along the new direction. For
                            ' example, with base (0,0), mouse (3,4) and angle π/2, the unit vector
                            ' is (0,1), the dot is 4, and the result is (0,4).
                            Case ResponseTypeEnum.Angle
                                If BasePoint Is Nothing Then
                                    Vector2d.Assign(lLocationWCS, lReturnLocation)
                                Else
                                    Dim v1 As Vector2d = lLocationWCS - BasePoint
                                    Dim uv As Vector2d

                                    uv = New Vector2d(Cos(lReturnAngle), Sin(lReturnAngle))
                                    Vector2d.Assign(BasePoint + (VectorBase.Dot(uv, v1) * uv), lReturnLocation)
                                End If
                            ' A typed distance is laid along the current, possibly snapped or
                            ' angle-constrained, direction. Snap takes precedence, and the angle
                            ' constraint applies only if no snap hit. Example: base (1,1),
                            ' constrained (4,5), distance 10 gives unit (0.6,0.8) and result
                            ' (7,9).
                            Case ResponseTypeEnum.Distance
                                If BasePoint IsNot Nothing Then
                                    If Not Me.SnapConstraint.ApplyConstraint(lConstrainedLocation, BasePoint) Then AngleConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
                                    Vector2d.Assign(Vector2d.UnitVector(lConstrainedLocation - BasePoint) * lReturnDistance + BasePoint, lReturnLocation)
                                End If
                                ' With a temporary base point, the entry is turned into a point.
                                ' The distance is recomputed from the transactor's own base point
                                ' (or lBasePoint if it has none) to the new location, so
                                ' ReturnDistance stays relative to the transactor.
                                If lBasePointMode = BasePointModeEnum.None Then Exit Select

                                If lTransactor.HasBasePoint Then
                                    lReturnDistance = Vector2d.Distance(lTransactor.BasePoint, lReturnLocation)
                                Else
                                    lReturnDistance = Vector2d.Distance(lBasePoint, lReturnLocation)
                                End If
                                lResponseType = ResponseTypeEnum.PointEntered

                            Case ResponseTypeEnum.PointEntered
                                ' The typed coordinates are in lConstrainedLocation. With a
                                ' factored or half-distance base point, SetReturnPointAndAngle
                                ' interpolates them towards BasePoint instead of using them as
                                ' they are.
                                SetReturnPointAndAngle()
                        End Select
                    Else
                        ' With no origin, a parsed pair is written straight into lReturnLocation.
                        ' On error it is restored to the constrained location, so a bad entry does
                        ' not move the return point.
                        lResponseType = InterpretConsoleResponse(e, Nothing, lReturnLocation)
                        If lResponseType = ResponseTypeEnum.Error Then Vector2d.Assign(lConstrainedLocation, lReturnLocation)
                    End If

                    e.Handled = (lResponseType <> ResponseTypeEnum.Error)
                End If

                If lResponseType = ResponseTypeEnum.Error Then
                    Me.Transactor.AppendStatusMessage(e.ErrMsg)
                Else

                    If lTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, lTransactor.TrackingPoint)
                    ' Captured before HandleEnteredData, so a temporary base point that shaped
                    ' this entry is cleared only after the transactor has consumed it.
                    Dim endTransaction As Boolean = (lBasePointMode <> BasePointModeEnum.None)

                    ' Remembered so that a later empty Enter can reuse this point.
                    Vector2d.Assign(lReturnLocation, lPreviousPoint)
                    lTransactor.HandleEnteredData()
                    If endTransaction Then EndBasePointMode()

                    ' If the transactor disengaged during HandleEnteredData, lIsEngaged is False
                    ' and lTransactor is Nothing, and this block is skipped. Otherwise the preview
                    ' is recomputed at the current mouse position (snap, else angle), so the
                    ' rubber band follows the new state without waiting for a mouse move.
                    If lIsEngaged AndAlso lTransactor.HasTrackingPoint Then
                        Vector2d.Assign(lLocationWCS, lConstrainedLocation)
                        If Not Me.SnapConstraint.ApplyConstraint(lConstrainedLocation, BasePoint) AndAlso Me.SnapConstraint.IntersectionSnapSet Is Nothing Then
                            AngleConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
                        End If
                        SetReturnPointAndAngle()
                        If lTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, lTransactor.TrackingPoint)
                        If suspendedTransactor IsNot Nothing AndAlso suspendedTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, suspendedTransactor.TrackingPoint)
                    End If
                    hostPanel.Refresh()
                End If

            Case ConsoleControlEnum.Function
                ' F3 toggles snap, F7 rounding, and F8 or F10 the angle constraint. After a
                ' toggle, a forced MouseMove pass redraws the preview with the changed constraint
                ' set.
                If e.KeyData = Keys.F3 OrElse e.KeyData = Keys.F7 OrElse e.KeyData = Keys.F8 OrElse e.KeyData = Keys.F10 Then
                    Select Case e.KeyData
                        Case Keys.F3
                            lSnapConstraint.ToggleActive()
                            If lSnapConstraint.Active Then
                                Transactor.AppendStatusMessage("Snap constraint active.")
                            Else
                                Transactor.AppendStatusMessage("Snap constraint not active.")
                            End If

                        Case Keys.F7
                            lRoundingConstraint.ToggleActive()
                            If lRoundingConstraint.Active Then
                                Transactor.AppendStatusMessage("Rounding constraint active.")
                            Else
                                Transactor.AppendStatusMessage("Rounding constraint not active.")
                            End If

                        Case Keys.F8, Keys.F10
                            lAngleConstraint.ToggleActive()
                            If lAngleConstraint.Active Then
                                Transactor.AppendStatusMessage("Angle constraint active.")
                            Else
                                Transactor.AppendStatusMessage("Angle constraint not active.")
                            End If


                    End Select

                    e.Handled = True
                    CadPanel_MouseMove(Nothing, Nothing)
                End If

            ' Tab cycles through overlapping snap candidates. The tracking point jumps to the
            ' newly selected snapped point.
            Case ConsoleControlEnum.Tab
                If Me.SnapConstraint.HasSnapSets Then
                    Me.SnapConstraint.MoveNextSnapSet()
                    If lTransactor.HasTrackingPoint Then Vector2d.Assign(Me.SnapConstraint.CurrentSnapSet.SnappedPoint, lTransactor.TrackingPoint)
                    hostPanel.Refresh()
                End If

            ' The first Escape only leaves a temporary base-point mode. Only when none is active
            ' does Escape reach the transactor.
            Case ConsoleControlEnum.Escape
                If lBasePointMode <> BasePointModeEnum.None Then
                    EndBasePointMode()
                Else
                    lTransactor.HandleControlCommand(e)
                    hostPanel.Refresh()
                End If

        End Select

    End Sub

#End Region

#Region "enter alt color"
    ''' <summary>
    ''' Letter hotkeys apply only while the console line is empty, so letters typed inside a value
    ''' or expression still reach the console. Virtual key codes 65–90 are Keys.A to Keys.Z, and
    ''' their enum names are the single letters used as keys. A transactor's own char command is
    ''' checked before the snap hotkeys. IgnoreNextChar then stops the letter from also being typed
    ''' into the console.
    ''' </summary>
    Private Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
        If e.Console.Response <> "" Then Exit Sub
        Select Case CType(e.Message.Msg, WM_MessageEnum)

            Case WM_MessageEnum.KeyDown    '(&H100) 'WM_KEYDOWN:
                Dim keyValue As Keys = CType(CType(e.Message.WParam, IntPtr).ToInt32, Keys)
                ' USE ESC FOR CANCEL... OTHERWISE MUST USE ESC SEVERAL TIMES TO GET OUT OF FUNCTION LOCK
                If 65 <= keyValue AndAlso keyValue <= 90 Then
                    Dim c As String = keyValue.ToString
                    If lTransactor.HandlesCharCommand(CChar(c)) Then
                        lTransactor.HandleCharCommand(CChar(c))
                        e.Handled = True
                        hostPanel.Refresh()
                    ElseIf snapCommands.ContainsKey(c) Then
                        HandleSnapCommand(snapCommands(c))
                        e.Handled = True
                    End If
                    e.IgnoreNextChar = e.Handled
                End If

            Case WM_MessageEnum.SysKeyDown '(&H104) 'WM_SYSKEYDOWN:
                Dim k As Keys = CType(CType(e.Message.WParam, IntPtr).ToInt32, Keys)
                ' Holding Alt (Keys.Menu) turns the angle constraint on for as long as the key is
                ' down. The matching key-up below turns it off again.
                If k = Keys.Menu Then
                    If Not lAngleConstraint.Active Then
                        lAngleConstraint.Active = True
                        Transactor.AppendStatusMessage("Angle constraint active.")
                        e.Handled = True
                    End If
                End If

            Case WM_MessageEnum.SysKeyUp '(&H105) 'WM_SYSKEYUP:
                Dim k As Keys = CType(CType(e.Message.WParam, IntPtr).ToInt32, Keys)
                If k = Keys.Menu Then
                    If lAngleConstraint.Active Then
                        lAngleConstraint.Active = False
                        Transactor.AppendStatusMessage("Angle constraint not active.")
                        e.Handled = True
                    End If
                End If

        End Select
    End Sub
#End Region

#Region "mouse events"
    Private lMouseIsDown As Boolean

    ''' <summary>Gets/sets a value indicating whether the mouse button is down.</summary>
    Friend Property MouseIsDown As Boolean
        Get
            Return lMouseIsDown
        End Get
        Set(ByVal value As Boolean)
            lMouseIsDown = value
        End Set
    End Property

    ''' <summary>
    ''' A right click with Shift opens the snap menu. A plain right click sends the transactor an
    ''' Enter with an empty response directly, which bypasses the empty-Enter handling in
    ''' CadPanelConsole_CommandIssued. In down-and-drag mode a left press picks once and the release
    ''' picks again in CadPanel_MouseUp, so one drag yields two points.
    ''' </summary>
    Private Sub CadPanel_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Right
                If My.Computer.Keyboard.ShiftKeyDown Then
                    lPopUpMenu.Show(hostPanel, e.Location)
                Else
                    lTransactor.HandleControlCommand(New ConsoleEventArgs(lTransactor.ConsolePrompt, "", ConsoleControlEnum.Enter, Keys.Enter))



                End If
            Case System.Windows.Forms.MouseButtons.Left
                If hostPanel.DownAndDragMode Then
                    If Not lMouseIsDown Then
                        DoMouseEvent()
                        lMouseIsDown = True
                    End If
                Else
                    DoMouseEvent()
                End If

            Case Else
                hostPanel.Refresh()
        End Select

    End Sub

    ''' <summary>
    ''' Ignores sender and e, which is why other methods call it with Nothing to force a recompute.
    ''' The double base point and grip constraints take precedence. When either applies, snap, angle
    ''' and rounding are skipped.
    ''' </summary>
    Private Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)

        Vector2d.Assign(lLocationWCS, lConstrainedLocation)

        Dim startHover As Boolean
        If ApplyDoubleBasePointConstraint(lConstrainedLocation) OrElse lGripConstraint.ApplyConstraint(lConstrainedLocation) Then

        Else

            ' A hit snap point may arm the hover timer, but only outside interpret modes and
            ' pending prompts. Nearest and extended-intersection snaps never arm it, and it is not
            ' armed once a double base point exists. hoverSnapSet records the candidate so the
            ' timer can check that the cursor is still on it.
            If Me.SnapConstraint.ApplyConstraint(lConstrainedLocation, BasePoint) Then
                Dim f As SnapFlagsEnum = Me.SnapConstraint.CurrentSnapSet.SnapFlag
                If InterpretMode = InterpretModeEnum.None AndAlso Not basePointModePending AndAlso Not hoverPending AndAlso
                        f <> SnapFlagsEnum.ExtendedIntersection AndAlso
                        f <> SnapFlagsEnum.Nearest AndAlso
                        lBasePointMode <> BasePointModeEnum.Double Then
                    hoverTimer.Stop()
                    hoverSnapSet = Me.SnapConstraint.CurrentSnapSet
                    startHover = True
                End If

            ElseIf Me.SnapConstraint.IntersectionSnapSet Is Nothing Then
                ' Angle and rounding run only when no extended-intersection candidate is pending.
                ' Angle runs first, so rounding then scales along the snapped direction and both
                ' constraints hold.
                lAngleConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)

                lRoundingConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
            End If

        End If

        SetReturnPointAndAngle()


        ' The suspended outer transactor's tracking point is updated as well, so its rubber band
        ' keeps following the cursor while a helper prompt is running.
        If lTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, lTransactor.TrackingPoint)
        If suspendedTransactor IsNot Nothing AndAlso suspendedTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, suspendedTransactor.TrackingPoint)
        hostPanel.LabelTracking.Text = GetTrackingText()

        hostPanel.Refresh()
        ' Started after Refresh, so the hover delay counts from when the snap is already on
        ' screen.
        If startHover Then hoverTimer.Start()

    End Sub

    Private Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)
        If hostPanel.DownAndDragMode AndAlso lMouseIsDown Then
            DoMouseEvent()
            lMouseIsDown = False
        End If
    End Sub
#End Region

#Region "cursor location properties"

#Region "calculate return point"
    ''' <summary>Indicates the point picked/typed by the user on the command line.</summary>
    Public ReadOnly Property ReturnLocation As Vector2d
        Get
            Return lReturnLocation.Clone
        End Get
    End Property
    Private lReturnLocation As New Vector2d

    ''' <summary>
    ''' The last accepted point. It is returned without cloning, so changing the returned vector
    ''' changes the point reused by the next empty Enter.
    ''' </summary>
    Private lPreviousPoint As New Vector2d
    Public ReadOnly Property PreviousPoint As Vector2d
        Get
            Return lPreviousPoint
        End Get
    End Property

#End Region

#End Region

#Region "mode menu"
    Friend ReadOnly Property PopUpMenu As ContextMenuStrip
        Get
            Return lPopUpMenu
        End Get
    End Property
    Private lPopUpMenu As ContextMenuStrip

    Private lSnapTip As SnapTip

    ''' <summary>
    ''' Builds the right-click snap menu and registers each item's ampersand letter as a console
    ''' hotkey. Labels are paired with lSnapConstraint.AllFlags by index, so that array must hold at
    ''' least eight flags in the same order as the labels.
    ''' </summary>
    Private Sub SetupPopupMenu()
        Dim allEntityBaseNounFlags() As String = {"&Center", "&Quadrant", "&End Point", "In&sertion", "&Intersection", "&Midpoint",
                                                  "Nea&rest", "&Perpendicular"}

        Dim allEntityBaseNounEnums() As SnapFlagsEnum = lSnapConstraint.AllFlags

        lSnapTip = New SnapTip(hostPanel)

        lPopUpMenu = New ContextMenuStrip
        lPopUpMenu.RenderMode = ToolStripRenderMode.Professional

        Dim button As New ToolStripMenuItem("&Base Point")
        button.Tag = SnapFlagsEnum.BasePoint

        Dim str As String = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

        button = New ToolStripMenuItem("&Double Base Point")
        button.Tag = SnapFlagsEnum.DoubleBasePoint

        str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

        button = New ToolStripMenuItem("&Factored Distance")
        button.Tag = SnapFlagsEnum.FactoredDistance

        str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

        button = New ToolStripMenuItem("&Half Distance")
        button.Tag = SnapFlagsEnum.HalfDistance

        str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

        lPopUpMenu.Items.Add(New ToolStripSeparator)

        Dim x As SnapFlagsEnum
        For i As Integer = 0 To allEntityBaseNounFlags.Length - 1
            str = allEntityBaseNounFlags(i)
            x = allEntityBaseNounEnums(i)

            button = New ToolStripMenuItem(str)
            button.Tag = x
            AddHandler button.Click, AddressOf PopupSnapButtonClick
            ' When the snap constraint's indexer returns an object for this flag, it is used as
            ' the menu item's image.
            If Me.SnapConstraint(x) IsNot Nothing Then button.Image = CType(Me.SnapConstraint(x), Image)
            lPopUpMenu.Items.Add(button)
            ' The tip text is the label with the ampersand removed, for example "End Point".
            ' lSnapTip shows it next to the cursor when that snap is hit.
            lSnapTip.Tips.Add(x, str.Replace("&", ""))

            str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
            If str <> "" Then
                button.ShortcutKeyDisplayString = "(" & str & ")"
                snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
            End If

        Next

        ' Extended intersection has a tip but no menu entry, because it is reached from the
        ' Intersection snap (see DoMouseEvent).
        lSnapTip.Tips.Add(SnapFlagsEnum.ExtendedIntersection, "Extended Intersection")


        lPopUpMenu.Items.Add(New ToolStripSeparator)

        Dim mnu As ToolStripMenuItem = New ToolStripMenuItem("Angle interval")
        ' "A" opens the keyword prompt for the angle interval. The four submenu items below set an
        ' interval directly and have no hotkey.
        snapCommands.Add("A", SnapFlagsEnum.SetAngleInterval)

        lPopUpMenu.Items.Add(mnu)

        button = New ToolStripMenuItem("15°")
        button.Tag = SnapFlagsEnum.SetAngleInterval15
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        mnu.DropDownItems.Add(button)


        button = New ToolStripMenuItem("30°")
        button.Tag = SnapFlagsEnum.SetAngleInterval30
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        mnu.DropDownItems.Add(button)

        button = New ToolStripMenuItem("45°")
        button.Tag = SnapFlagsEnum.SetAngleInterval45
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        mnu.DropDownItems.Add(button)

        button = New ToolStripMenuItem("90°")
        button.Tag = SnapFlagsEnum.SetAngleInterval90
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        mnu.DropDownItems.Add(button)

        button = New ToolStripMenuItem("Se&t snaps")
        button.Tag = SnapFlagsEnum.SetSnaps

        str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

        button = New ToolStripMenuItem("Set r&ounding distance")
        button.Tag = SnapFlagsEnum.SetRoundingDistance

        str = ControlExtensions.GetShortcutCharacterFromAmpersand(button)
        If str <> "" Then
            button.ShortcutKeyDisplayString = "(" & str & ")"
            snapCommands.Add(str, CType(button.Tag, SnapFlagsEnum)) 'the string must be in uppercase (toupper), single-letter
        End If
        AddHandler button.Click, AddressOf PopupSnapButtonClick
        lPopUpMenu.Items.Add(button)

    End Sub

    Private Sub PopupSnapButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        HandleSnapCommand(CType(DirectCast(sender, ToolStripMenuItem).Tag, SnapFlagsEnum))
    End Sub

    Private hoverSnapSet As SnapSet
    Private hoverTimer As Timers.Timer
    Private hoverPending As Boolean

    ''' <summary>
    ''' Non-negative flag values are entity snap types. They switch snapping on and pass the single
    ''' flag to SetFlags with False. Negative values are commands handled below.
    ''' </summary>
    Private Sub HandleSnapCommand(ByVal flag As SnapFlagsEnum)

        If CInt(flag) >= 0 Then
            If Not Me.SnapConstraint.Active Then Me.SnapConstraint.Active = True
            Me.SnapConstraint.SetFlags(flag, False)
            lTransactor.AppendStatusMessage(" snapping to: " & flag.ToString.ToLower)

            Return
        End If

        Select Case flag

            Case SnapFlagsEnum.SetAngleInterval

                ' Suspends the engaged transactor and runs a keyword prompt whose values are the
                ' interval numbers. AngleInterval_TransactionEnded applies the chosen value and
                ' resumes the transactor.
                Dim gkw As New tGetKeyWord(hostPanel)
                suspendedTransactor = lTransactor
                Transactor.Suspend()
                gkw.SetKeyWords(New String() {"15°", "30°", "45°", "90°"}, New Object() {15, 30, 45, 90})
                gkw.StatusMessage = "Angle Constraint"
                gkw.ConsolePrompt = "Choose angle interval:"
                gkw.BeginTransaction(New TransactionArgs(New TransactorCallBack(AddressOf AngleInterval_TransactionEnded), Nothing))
            Case SnapFlagsEnum.SetAngleInterval15
                lAngleConstraint.Interval = 15
            Case SnapFlagsEnum.SetAngleInterval30
                lAngleConstraint.Interval = 30
            Case SnapFlagsEnum.SetAngleInterval45
                lAngleConstraint.Interval = 45
            Case SnapFlagsEnum.SetAngleInterval90
                lAngleConstraint.Interval = 90

            Case SnapFlagsEnum.SetSnaps
                ' The dialog starts from the snap defaults. On OK, its flags are applied with
                ' True, snapping is switched on, and the preview is recomputed.
                Dim frm As SnapFlagsForm = New SnapFlagsForm
                frm.SetFlags(lSnapConstraint.DefaultFlags)
                If frm.ShowDialog(hostPanel) = Windows.Forms.DialogResult.OK Then
                    Me.SnapConstraint.SetFlags(frm.ReturnFlags, True)
                    lSnapConstraint.Active = True
                    CadPanel_MouseMove(Nothing, Nothing)
                End If

            Case SnapFlagsEnum.SetRoundingDistance
                Dim inputDlg As InputBox = New InputBox
                Dim lengthUnits As Units = hostPanel.LengthUnits
                Dim annotationScale As Double = hostPanel.CurrentEntityList.AnnotationScale
                ' The prompt is prefilled with the current rounding distance, formatted in
                ' tracking units.
                Dim result As System.Windows.Forms.DialogResult = inputDlg.ShowDialog(hostPanel, "Enter rounding distance: ", hostPanel.LengthFormatTracking.GetFormattedString(hostPanel.RoundingDistance), "Set rounding distance", InputBox.ValidationEnum.NumericMin, lengthUnits, annotationScale / 100.0, 0.0, Nothing)

                If result = Windows.Forms.DialogResult.OK Then
                    ' The parsed value is written back into hostPanel.RoundingDistance through the
                    ' output argument, and rounding is then switched on.
                    Units.TryParse(inputDlg.Response, lengthUnits, lengthUnits, hostPanel.RoundingDistance)
                    lRoundingConstraint.Active = True
                    CadPanel_MouseMove(Nothing, Nothing)
                End If

            Case SnapFlagsEnum.HalfDistance, SnapFlagsEnum.FactoredDistance, SnapFlagsEnum.DoubleBasePoint, SnapFlagsEnum.BasePoint

                ' There is only one suspendedTransactor slot. A second base-point command while
                ' one is active or pending is refused with a status message.
                If lBasePointMode <> BasePointModeEnum.None OrElse suspendedTransactor IsNot Nothing Then
                    hostPanel.StatusMessage &= "Extended snap not valid: already in a base-point mode."
                    Exit Sub
                End If

                Select Case flag

                    Case SnapFlagsEnum.BasePoint
                        basePointModePending = True
                        lGetBasePoint.StatusMessage = "New base point: "
                        ' The helper prompt gets the current origin, so it can draw its rubber
                        ' band from there while the new base point is picked.
                        lGetBasePoint.BasePoint = BasePoint
                        suspendedTransactor = lTransactor
                        lTransactor.Suspend()
                        ' Factor 1 means the picked point becomes a pure base point and no
                        ' interpolation is applied.
                        lFactor = 1
                        basePointModePending = True
                        lGetBasePoint.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf GetBasePoint_TransactionEnded), Nothing))

                    Case SnapFlagsEnum.DoubleBasePoint
                        lGetBasePoint.BasePoint = BasePoint
                        lGetBasePoint.StatusMessage = "Double base point (first point): "

                        lFactor = 1
                        suspendedTransactor = lTransactor
                        lTransactor.Suspend()
                        basePointModePending = True
                        ' Args 0 tells GetDoubleBasePoint_TransactionEnded that this is the first
                        ' of the two points.
                        lGetBasePoint.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf GetDoubleBasePoint_TransactionEnded), 0))


                    Case SnapFlagsEnum.FactoredDistance
                        suspendedTransactor = lTransactor
                        lTransactor.Suspend()
                        basePointModePending = True
                        ' The factor is asked first. Factor_TransactionEnded then starts the point
                        ' prompt, and GetBasePoint_TransactionEnded completes the mode.
                        lGetFactor.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf Factor_TransactionEnded), Nothing))

                    Case SnapFlagsEnum.HalfDistance
                        lGetBasePoint.StatusMessage = "Halfway point between selected points: "
                        lGetBasePoint.BasePoint = BasePoint
                        suspendedTransactor = lTransactor
                        lTransactor.Suspend()
                        ' With factor 0.5, SetReturnPointAndAngle interpolates the return location
                        ' halfway along the factor between the new base point and the cursor.
                        lFactor = 0.5
                        basePointModePending = True
                        lGetBasePoint.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf GetBasePoint_TransactionEnded), Nothing))

                End Select

        End Select
    End Sub

#End Region

#Region "set mouse down behavior"
    Friend ReadOnly Property PendingEntity As eEntity
        Get
            ' During a helper prompt, the entity being built belongs to the suspended outer
            ' transactor, not to the helper.
            If suspendedTransactor IsNot Nothing Then Return suspendedTransactor.PendingEntity
            Return lTransactor.PendingEntity
        End Get
    End Property

    ''' <summary>
    ''' Handles a pick. An extended-intersection mode already in progress is finished at the click
    ''' position first. Then the precedence is: double base point, a grip's gripped point, the
    ''' current snap point, and otherwise angle and rounding.
    ''' </summary>
    Private Sub DoMouseEvent()
        Vector2d.Assign(lLocationWCS, lConstrainedLocation)
        If Me.SnapConstraint.IntersectionMode Then Me.SnapConstraint.EndEIMode(lConstrainedLocation, BasePoint)

        Dim endTransaction As Boolean
        If Not ApplyDoubleBasePointConstraint(lConstrainedLocation) Then
            If lGripConstraint.HasGrip Then
                Vector2d.Assign(lGripConstraint.Grip.GrippedPoint, lConstrainedLocation)
            ElseIf Me.SnapConstraint.HasSnapSets Then
                Dim currentSet As SnapSet = Me.SnapConstraint.CurrentSnapSet
                Vector2d.Assign(currentSet.SnappedPoint, lConstrainedLocation)
                Me.SnapConstraint.ClearSnaps()
            Else
                ' With an extended-intersection candidate and no direct snap, this click only
                ' starts the two-step intersection mode. No point is delivered to the transactor.
                If Me.SnapConstraint.IntersectionSnapSet IsNot Nothing Then
                    Me.SnapConstraint.BeginEIMode()
                    Vector2d.Assign(lConstrainedLocation, lReturnLocation)
                    Exit Sub
                End If
                lAngleConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
                lRoundingConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
            End If
        End If

        lResponseType = ResponseTypeEnum.PointPicked
        SetReturnPointAndAngle()
        Me.SnapConstraint.ClearAll()
        endTransaction = (lBasePointMode <> BasePointModeEnum.None)
        ' The tracking point and previous point are both set from the final return location before
        ' the transactor reads it. The steps that follow match the console Enter path.
        If lTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, lTransactor.TrackingPoint)
        Vector2d.Assign(lReturnLocation, lPreviousPoint)
        lTransactor.HandleEnteredData()
        If endTransaction Then EndBasePointMode()

        If lIsEngaged AndAlso lTransactor.HasTrackingPoint Then
            Vector2d.Assign(lLocationWCS, lConstrainedLocation)
            If Not Me.SnapConstraint.ApplyConstraint(lConstrainedLocation, BasePoint) AndAlso Me.SnapConstraint.IntersectionSnapSet Is Nothing Then
                lAngleConstraint.ApplyConstraint(lConstrainedLocation, BasePoint)
            End If
            SetReturnPointAndAngle()
            If lTransactor.HasTrackingPoint Then Vector2d.Assign(lReturnLocation, lTransactor.TrackingPoint)
        End If
        hostPanel.Refresh()
    End Sub
#End Region

    ''' <summary>
    ''' Paints the overlays in layers: the angle arc, tracking lines, polar guide lines, the
    ''' transactor's own temporary geometry, and finally grip or snap highlights on top.
    ''' </summary>
    Friend Sub DrawTemp(ByVal g As Graphics)
        If Not lIsEngaged Then Exit Sub

        'Draw angular arc
        If lInterpretMode = InterpretModeEnum.Angle AndAlso Transactor.HasBasePoint Then
            Dim v1 As Vector2d = lReturnLocation - BasePoint
            Dim dist As Double = VectorBase.Magnitude(v1)
            If dist > 0 Then
                Dim arcStart As Double = lReturnAngle
                Dim ptStart As PointF
                Dim rect As RectangleF
                Dim startAngle, sweepAngleDeg As Single
                Dim v3 As Vector2d
                ' The ToPCS overload produces the rectangle, start angle and sweep of an arc of
                ' radius dist/4. The arc runs from the transactor's ReferenceAngle through
                ' lReturnAngle. Sweeps of 0.5° or less are not drawn.
                hostPanel.ToPCS(BasePoint, dist * 0.25, Transactor.ReferenceAngle, arcStart, rect, startAngle, sweepAngleDeg)
                If Abs(sweepAngleDeg) > 0.5 Then
                    v3 = New Vector2d(Cos(Transactor.ReferenceAngle), Sin(Transactor.ReferenceAngle))

                    g.DrawLine(hostPanel.CursorCP.TrackingPen, hostPanel.ToPCS(BasePoint), hostPanel.ToPCS(BasePoint + v3 * dist))

                    If rect.Width > 2 AndAlso rect.Height > 2 Then g.DrawArc(hostPanel.CursorCP.TrackingPen, rect, startAngle, sweepAngleDeg)
                    ptStart = hostPanel.ToPCS(Vector2d.InterpolatedPoint(BasePoint, lReturnLocation, 0.25))
                    g.DrawEllipse(hostPanel.CursorCP.TrackingPen, ptStart.X - 2, ptStart.Y - 2, 4, 4)

                End If
            End If
        End If

        If lTransactor.HasBasePoint OrElse lBasePointMode <> BasePointModeEnum.None Then

            ' Factored mode draws three lines: temporary base point to cursor, second base point
            ' to cursor in Double mode, and the transactor's base point to the interpolated return
            ' point.
            If lTransactor.HasBasePoint AndAlso lBasePointMode <> BasePointModeEnum.None AndAlso lFactor <> 1.0 Then
                Dim p1, p2 As PointF
                p1 = hostPanel.ToPCS(BasePoint)
                p2 = hostPanel.ToPCS(lConstrainedLocation)
                ' Returns when the projected end point is more than ten panel widths to the right.
                ' This also skips the transactor's own drawing and the highlights below.
                If p2.X > hostPanel.Width * 10.0 Then Exit Sub
                g.DrawLine(lTrackingPen, p1, p2)
                If lBasePointMode = BasePointModeEnum.Double Then
                    p1 = hostPanel.ToPCS(basePoint1)
                    g.DrawLine(lTrackingPen, p1, p2)

                End If

                If Not (lTransactor.SuppressTrackingLine) Then
                    p1 = hostPanel.ToPCS(lTransactor.BasePoint)
                    p2 = hostPanel.ToPCS(lReturnLocation)
                    g.DrawLine(lTrackingPen, p1, p2)
                End If
            ElseIf lBasePointMode <> BasePointModeEnum.None Then
                Dim p1, p2 As PointF
                p1 = hostPanel.ToPCS(BasePoint)
                p2 = hostPanel.ToPCS(lConstrainedLocation)
                If p2.X > hostPanel.Width * 10.0 Then Exit Sub
                g.DrawLine(lTrackingPen, p1, p2)
                If lBasePointMode = BasePointModeEnum.Double Then
                    p1 = hostPanel.ToPCS(basePoint1)
                    g.DrawLine(lTrackingPen, p1, p2)
                End If
            ElseIf lTransactor.HasTrackingPoint AndAlso Not (lTransactor.SuppressTrackingLine) Then
                Dim p1, p2 As PointF
                p1 = hostPanel.ToPCS(BasePoint)
                p2 = hostPanel.ToPCS(lTransactor.TrackingPoint)
                If p2.X > hostPanel.Width * 10.0 Then Exit Sub
                g.DrawLine(lTrackingPen, p1, p2)

            End If

            ' Draws NumberOfAngles×2 infinite lines through the base point, measured from the WCS
            ' x axis. With a 45° interval that gives 4 lines at 0°, 45°, 90° and 135°, covering
            ' all eight directions. The ends lie at twice the view diagonal, and each line is
            ' clipped to the view limit, so it is drawn only when the clipping yields exactly two
            ' boundary points.
            If lAngleConstraint.Active Then

                Dim arcRad, diag As Double
                Dim temp, lineStart, lineEnd As Vector2d
                Dim rect As BoxAligned
                Dim p1, p2 As PointF

                arcRad = 0
                rect = hostPanel.CurrentLayout.ViewLimit
                diag = rect.Diagonal * 2.0#
                temp = New Vector2d(1.0#, 0.0#)

                Dim listBoundary As New List(Of Vector2d)

                For j As Integer = 0 To lAngleConstraint.NumberOfAngles * 2 - 1
                    temp.SetValues(Cos(arcRad) * diag, Sin(arcRad) * diag)
                    lineStart = BasePoint + temp
                    lineEnd = BasePoint - temp
                    listBoundary.Clear()

                    If Box.Intersects(rect, lineStart, lineEnd, listBoundary, 0.000001, False) AndAlso listBoundary.Count = 2 Then
                        p1 = hostPanel.ToPCS(listBoundary.Item(0))
                        p2 = hostPanel.ToPCS(listBoundary.Item(1))
                        g.DrawLine(polarPen, p1, p2)
                    End If
                    arcRad += lAngleConstraint.IntervalRad
                Next

                ' The second set through basePoint1 continues from where arcRad stopped, a half
                ' turn on. Lines are undirected, so this covers the same directions.
                If lBasePointMode = BasePointModeEnum.Double Then
                    For j As Integer = 0 To lAngleConstraint.NumberOfAngles * 2 - 1
                        temp.SetValues(Cos(arcRad) * diag, Sin(arcRad) * diag)
                        lineStart = basePoint1 + temp
                        lineEnd = basePoint1 - temp
                        listBoundary.Clear()

                        If Box.Intersects(rect, lineStart, lineEnd, listBoundary, 0.000001, False) AndAlso listBoundary.Count = 2 Then
                            p1 = hostPanel.ToPCS(listBoundary.Item(0))
                            p2 = hostPanel.ToPCS(listBoundary.Item(1))
                            g.DrawLine(polarPen, p1, p2)
                        End If
                        arcRad += lAngleConstraint.IntervalRad
                    Next
                End If


            End If
        End If

        ' While a helper prompt runs, the suspended outer transactor draws its preview instead of
        ' the helper.
        If suspendedTransactor Is Nothing Then
            lTransactor.DrawTemp(g)
        Else
            suspendedTransactor.DrawTemp(g)
        End If

        If lGripConstraint.HasGrip Then
            Grip.DrawHighlighted(lGripConstraint.Grip, g, hostPanel)

        ElseIf Me.SnapConstraint.HasSnapSets Then
            Dim highlightArgs As DrawArgs = New DrawArgs(hostPanel.CurrentEntityList, g, hostPanel, hostPanel, DrawContextEnum.Highlight Or DrawContextEnum.Snap, hostPanel.DisplayAlternateColors, hostPanel.BackColor)
            highlightArgs.ViewLimit = hostPanel.CurrentLayout.ViewLimit
            Dim currentSet As SnapSet = Me.SnapConstraint.CurrentSnapSet
            ' A snap found inside a block reference carries a Transform. The entity is then
            ' highlighted through a BlockTransformProvider, so it appears where the block instance
            ' places it.
            If currentSet.Transform Is Nothing Then
                highlightArgs.TransformPCS = hostPanel
            Else 'DRAW VIA BLOCKREFERENCE
                highlightArgs.TransformPCS = New BlockTransformProvider(hostPanel, currentSet.Transform)
            End If
            eEntity.Draw(currentSet.Entity, highlightArgs)

            ' An intersection snap also highlights the second entity, which is held in
            ' IntersectionSnapSet.
            If currentSet.SnapFlag = SnapFlagsEnum.Intersection Then
                If Me.SnapConstraint.IntersectionSnapSet.Entity IsNot Nothing Then
                    currentSet = Me.SnapConstraint.IntersectionSnapSet
                    If currentSet.Transform Is Nothing Then
                        highlightArgs.TransformPCS = hostPanel
                    Else 'DRAW VIA BLOCKREFERENCE
                        highlightArgs.TransformPCS = New BlockTransformProvider(hostPanel, currentSet.Transform)
                    End If
                    eEntity.Draw(currentSet.Entity, highlightArgs)
                End If
            End If

            Me.SnapConstraint.DrawImage(g, lSnapConstraint.CurrentSnapSet)

            lSnapTip.Draw(g, Me.LocationPCS, lSnapConstraint.CurrentSnapSet.SnapFlag)

        ElseIf Me.SnapConstraint.IntersectionSnapSet IsNot Nothing Then

            Dim currentSet As SnapSet = Me.SnapConstraint.IntersectionSnapSet
            Dim highlightArgs As DrawArgs = New DrawArgs(hostPanel.CurrentEntityList, g, hostPanel, hostPanel, DrawContextEnum.Highlight Or DrawContextEnum.Snap, hostPanel.DisplayAlternateColors, hostPanel.BackColor)
            Me.SnapConstraint.DrawImage(g, currentSet)

            If currentSet.Transform Is Nothing Then
                highlightArgs.TransformPCS = hostPanel
            Else 'DRAW VIA BLOCKREFERENCE
                highlightArgs.TransformPCS = New BlockTransformProvider(hostPanel, currentSet.Transform)
            End If
            eEntity.Draw(currentSet.Entity, highlightArgs)

            lSnapTip.Draw(g, Me.LocationPCS, SnapFlagsEnum.ExtendedIntersection)
        End If

    End Sub

#Region "snap"
    ''' <summary>
    ''' Refreshes the transactor's cursor and reports the snap constraint as the changed object.
    ''' </summary>
    Private Sub SnapConstraint_ActiveStateChanged(sender As Object, e As EventArgs)
        lTransactor.SetCursor()
        OnChanged(New ObjectChangedEventArgs(Me.SnapConstraint, "Active"))
    End Sub
#End Region

#Region "angle interval change - drop down menu"
    Private Sub AngleInterval_TransactionEnded(e As TransactionArgs)
        ResumeTransactor()
        Select Case e.Result
            Case TransactorResultEnum.Failed, TransactorResultEnum.Canceled
                Transactor.AppendStatusMessage("angle interval unchanged")
            Case TransactorResultEnum.Successful
                Dim gkw As tGetKeyWord = CType(e.Transactor, tGetKeyWord)
                ' The keyword values are 15, 30, 45 or 90, all inside the 10–90 range that the
                ' Interval setter accepts.
                lAngleConstraint.Interval = CSng(gkw.ReturnValue)
                lAngleConstraint.Active = True
                Transactor.AppendStatusMessage("angle interval set to " & gkw.ReturnValue.ToString & "°")
        End Select
    End Sub

    ''' <summary>
    ''' Accepts angles from 10 to 90 that divide 90 exactly. 30 passes (90 Mod 30 = 0), 20 is
    ''' rejected (90 Mod 20 = 10), and 22.5 passes because Mod works on doubles.
    ''' </summary>
    Private Sub AngleVadlidationCallback(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        Dim angle As Double
        If Not Double.TryParse(CStr(e.NewValue), angle) Then
            e.Message = CStr("Couldn't parse '" + e.NewValue + "' to a number.")
            e.Cancel = True
            Exit Sub
        End If
        If angle < 10 OrElse angle > 90 Then
            e.Message = "Angle must be between 10 and 90 degrees."
            e.Cancel = True
        ElseIf 90 Mod angle <> 0 Then
            e.Message = "Angle must be even fraction of 90 degrees."
            e.Cancel = True
        End If
    End Sub
#End Region

#Region "get base point"
    Private lGetBasePoint As tGetPoint
    Private basePoint1 As Vector2d

    ''' <summary>
    ''' True while a helper prompt is collecting a base point or factor. It blocks hover-based base
    ''' points during that time.
    ''' </summary>
    Private basePointModePending As Boolean

    ''' <summary>
    ''' Clears every piece of temporary base-point state. Resetting lFactor to 1 stops
    ''' SetReturnPointAndAngle from interpolating.
    ''' </summary>
    Private Sub EndBasePointMode()
        lBasePointMode = BasePointModeEnum.None
        lBasePoint = Nothing
        basePoint1 = Nothing
        basePointModePending = False
        lFactor = 1
        hostPanel.Refresh()
    End Sub

#End Region

#Region "get double base point"
    ''' <summary>
    ''' A two-step prompt. After the first point (Args 0), that point becomes the helper's base
    ''' point for the second prompt (Args 1). Only after the second point is Double mode set and the
    ''' outer transactor resumed. A cancel at either step resumes without entering Double mode.
    ''' </summary>
    Private Sub GetDoubleBasePoint_TransactionEnded(ByVal e As TransactionArgs)
        Select Case e.Result
            Case TransactorResultEnum.Successful
                If CInt(e.Args) = 0 Then
                    lBasePoint = lGetBasePoint.ReturnValue
                    lGetBasePoint.BasePoint = lBasePoint

                    lGetBasePoint.StatusMessage = "Double base point (second point): "

                    lGetBasePoint.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf GetDoubleBasePoint_TransactionEnded), 1))
                Else

                    basePoint1 = lGetBasePoint.ReturnValue
                    lBasePointMode = BasePointModeEnum.Double
                    basePointModePending = False
                    ResumeTransactor()
                End If
            Case TransactorResultEnum.Failed, TransactorResultEnum.Canceled
                basePointModePending = False
                ResumeTransactor()
        End Select
    End Sub
#End Region

#Region "get base point"
    ''' <summary>
    ''' Shared by the base-point, half-distance and factored-distance commands. Each of those sets
    ''' lFactor before the prompt. A cancel leaves the mode None, so a leftover factor has no effect
    ''' in SetReturnPointAndAngle.
    ''' </summary>
    Private Sub GetBasePoint_TransactionEnded(e As TransactionArgs)
        If e.Result = TransactorResultEnum.Successful Then
            lBasePoint = lGetBasePoint.ReturnValue
            lBasePointMode = BasePointModeEnum.Single
        End If
        basePointModePending = False
        ResumeTransactor()
    End Sub
#End Region

#Region "get factor"
    Private lGetFactor As tGetNumber
    Private Sub Factor_TransactionEnded(e As TransactionArgs)
        If e.Result = TransactorResultEnum.Successful Then
            lGetBasePoint.StatusMessage = "Factored distance between points: "

            ' The point prompt draws from the outer transactor's base point, because the helper
            ' itself is what is running now.
            lGetBasePoint.BasePoint = suspendedTransactor.BasePoint

            lFactor = lGetFactor.ReturnValue
            ' Rebuilds the return location from the raw mouse point, so the new factor does not
            ' act on a stale constrained value.
            Vector2d.Assign(lLocationWCS, lConstrainedLocation)
            Vector2d.Assign(lConstrainedLocation, lReturnLocation)
            lGetBasePoint.BeginTransaction(New TransactionArgs(Nothing, New TransactorCallBack(AddressOf GetBasePoint_TransactionEnded), Nothing))
        Else
            basePointModePending = False
            ResumeTransactor()
        End If
    End Sub
#End Region

#Region "factor & half point base point"
    Private lFactor As Double = 1
#End Region

#Region "suspend"
    Private suspendedTransactor As tTransactorConstrained
    ''' <summary>
    ''' Restores the suspended transactor and clears the slot, which re-enables base-point commands
    ''' and lets Disengage end base-point mode again. Return values are then recomputed, and the
    ''' tracking point is moved to the raw mouse location.
    ''' </summary>
    Private Sub ResumeTransactor()
        suspendedTransactor.Resume(True, True)
        suspendedTransactor = Nothing
        SetReturnPointAndAngle()
        If lTransactor.HasTrackingPoint Then Vector2d.Assign(lLocationWCS, lTransactor.TrackingPoint)
        hostPanel.Refresh()
    End Sub
#End Region

#Region "return point & angle"
    ''' <summary>Sets the ReturnAngle & ReturnDistance values.</summary>
    ''' <remarks>The angle domain is determined by <see cref="AngleCalculationHint"/>.</remarks>
    Private Sub SetReturnPointAndAngle()
        If lBasePointMode <> BasePointModeEnum.None AndAlso lFactor <> 1 Then
            Vector2d.Assign(Vector2d.InterpolatedPoint(BasePoint, lConstrainedLocation, lFactor), lReturnLocation)
        Else
            Vector2d.Assign(lConstrainedLocation, lReturnLocation)
        End If
        If lTransactor.HasBasePoint Then

            Select Case AngleCalculationHint
                ' Keeps the sign of the previous angle, so an angle can run past a full turn in
                ' one direction. The sign flips only on a small step across zero, where keeping it
                ' would jump by more than 1.9π. Example: previous 0.05, raw −0.05 becomes 6.23
                ' after wrapping; that is more than 1.9π away, so it returns to −0.05. A previous
                ' angle of exactly 0 counts as positive.
                Case AngleCalculationHintEnum.PlusOrMinus2Pi
                    Dim origAngle As Double = lReturnAngle
                    Dim origSign As Integer = Math.Sign(origAngle)
                    lReturnAngle = Vector2d.Angle(lReturnLocation - lTransactor.BasePoint) - lTransactor.ReferenceAngle
                    If origSign >= 0 Then
                        If lReturnAngle >= 2 * PI Then
                            lReturnAngle -= 2 * PI
                        ElseIf lReturnAngle < 0 Then
                            lReturnAngle += 2 * PI
                        End If
                    Else
                        If lReturnAngle <= -2 * PI Then
                            lReturnAngle += 2 * PI
                        ElseIf lReturnAngle > 0 Then
                            lReturnAngle -= 2 * PI
                        End If
                    End If
                    If Abs(lReturnAngle - origAngle) > 1.9 * PI Then
                        If origSign >= 0 Then
                            lReturnAngle -= 2 * PI
                        Else
                            lReturnAngle += 2 * PI
                        End If
                    End If

                Case AngleCalculationHintEnum.PlusOrMinusPi
                    'CALCULATE ANGLE IN REAL DOMAIN OF: [-PI, PI]
                    lReturnAngle = Vector2d.Angle(lReturnLocation - lTransactor.BasePoint) - lTransactor.ReferenceAngle
                    ' Example: a raw difference of 3.5 rad becomes 3.5 − 2π ≈ −2.78.
                    If lReturnAngle > PI Then
                        lReturnAngle -= 2 * PI
                    ElseIf lReturnAngle < -PI Then
                        lReturnAngle += 2 * PI
                    End If

                Case AngleCalculationHintEnum.ZeroTo2Pi
                    'CALCULATE ANGLE IN REAL DOMAIN OF [0, 2PI)
                    lReturnAngle = Vector2d.Angle(lReturnLocation - lTransactor.BasePoint) - lTransactor.ReferenceAngle
                    ' Example: a raw difference of −0.5 rad becomes −0.5 + 2π ≈ 5.78.
                    If lReturnAngle >= 2 * PI Then
                        lReturnAngle -= 2 * PI
                    ElseIf lReturnAngle < 0 Then
                        lReturnAngle += 2 * PI
                    End If

            End Select
            lReturnDistance = Vector2d.Distance(lReturnLocation, lTransactor.BasePoint)
        End If
    End Sub
#End Region

#Region "hover base point"
    ''' <summary>
    ''' A Timers.Timer raises Elapsed on a thread-pool thread, so the work is marshalled to the
    ''' panel's thread. It happens only if the current snap candidate is still the same object that
    ''' armed the timer.
    ''' </summary>
    Private Sub hoverTimer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)
        If hoverSnapSet Is Me.SnapConstraint.CurrentSnapSet Then ControlExtensions.TryInvoke(hostPanel, New IO1.GenericDelegate(AddressOf hoverApplyBasePoint))
    End Sub

    ''' <summary>
    ''' The first hover on a snap point sets a single temporary base point there. A hover on a
    ''' different point while in Single mode adds the second point and switches to Double.
    ''' hoverSnapSet is cleared afterwards, so each arming of the timer adds at most one point.
    ''' </summary>
    Private Sub hoverApplyBasePoint()
        If hoverSnapSet Is Nothing Then Exit Sub

        If hoverPending Then Exit Sub

        hoverPending = True

        If lBasePointMode = BasePointModeEnum.None Then
            lBasePoint = hoverSnapSet.SnappedPoint.Clone
            lBasePointMode = BasePointModeEnum.Single

        ElseIf lBasePointMode = BasePointModeEnum.Single AndAlso lBasePoint <> hoverSnapSet.SnappedPoint Then
            basePoint1 = hoverSnapSet.SnappedPoint.Clone
            lBasePointMode = BasePointModeEnum.Double

        End If
        SetReturnPointAndAngle()
        If lTransactor.HasTrackingPoint Then Vector2d.Assign(lLocationWCS, lTransactor.TrackingPoint)
        hostPanel.Refresh()

        hoverSnapSet = Nothing
        hoverPending = False
    End Sub

#End Region

#Region "transactor reference"
    Private Function InterpretConsoleResponse(ByVal e As ConsoleEventArgs, ByVal basePt As Vector2d, ByRef retPoint As Vector2d) As ResponseTypeEnum

        Dim absoluteXYPolar As Boolean = False
        Dim s As String = e.Response
        If s Like "@*" Then
            absoluteXYPolar = True
            s = s.TrimStart("@"c)
        End If
        Dim xy As String() = s.Split(","c)

        If absoluteXYPolar Then
            Dim x, y As Double
            If xy.Length <> 2 OrElse Not (Units.TryParse(xy(0), hostPanel.LengthUnits, hostPanel.LengthUnits, x) OrElse TryInterpretMathExpressionDist(Me, xy(0), x)) OrElse Not (Units.TryParse(xy(1), hostPanel.LengthUnits, hostPanel.LengthUnits, y) OrElse TryInterpretMathExpressionDist(Me, xy(1), y)) Then
                e.ErrMsg = "Invalid entry: ""@"" must precede an ordered pair of numbers separated by a comma."
                Return ResponseTypeEnum.Error
            End If

            If basePt Is Nothing Then
                e.ErrMsg = "Invalid entry: ""@"" is only allowed if there is a previous point."
                Return ResponseTypeEnum.Error
            Else

                x += basePt(0) : y += basePt(1)
                retPoint.SetValues(x, y)
                Return ResponseTypeEnum.PointEntered
            End If

        ElseIf xy.Length < 1 OrElse xy.Length > 2 Then

            e.ErrMsg = "Invalid entry: Enter an ordered pair of numbers separated by a comma or a numeric distance."
            Return ResponseTypeEnum.Error

        ElseIf xy.Length = 1 Then
            Dim x As Double
            If lInterpretMode = InterpretModeEnum.Angle AndAlso lBasePointMode = BasePointModeEnum.None Then
                If Not Units.TryParse(xy(0), hostPanel.AngleFormatTracking.Units, hostPanel.AngleFormatTracking.Units, x) Then
                    e.ErrMsg = "Invalid entry: could not parse '" & xy(0) & "' into an angle."
                    Return ResponseTypeEnum.Error
                End If

                ' The angle is parsed in the panel's tracking angle units and converted to
                ' radians, the unit ReturnAngle is always kept in.
                lReturnAngle = Units.Convert(x, hostPanel.AngleFormatTracking.Units, CadPanel.RadianUnits)

                Return ResponseTypeEnum.Angle

            ElseIf lInterpretMode = InterpretModeEnum.Distance AndAlso lBasePointMode = BasePointModeEnum.None Then

                If Units.TryParse(xy(0), hostPanel.LengthUnits, hostPanel.LengthUnits, x) OrElse TryInterpretMathExpressionDist(Me, xy(0), x) Then

                    lReturnDistance = x

                    Return ResponseTypeEnum.Distance

                Else
                    e.ErrMsg = "Invalid entry: could not parse '" & xy(0) & "' into an distance."
                    Return ResponseTypeEnum.Error

                End If

            Else
                If basePt Is Nothing Then
                    e.ErrMsg = "Invalid entry: A numeric distance is only allowed if there is a base point."
                    Return ResponseTypeEnum.Error

                Else
                    If Units.TryParse(xy(0), hostPanel.LengthUnits, hostPanel.LengthUnits, x) OrElse TryInterpretMathExpressionDist(Me, xy(0), x) Then
                        lReturnDistance = x
                        Return ResponseTypeEnum.Distance
                    Else
                        e.ErrMsg = "Invalid entry: could not parse '" & xy(0) & "' into an distance."
                        Return ResponseTypeEnum.Error

                    End If


                End If

            End If
        Else 'THERE ARE 2 ORDINATES

            Dim x, y As Double
            If (Units.TryParse(xy(0), hostPanel.LengthUnits, hostPanel.LengthUnits, x) OrElse TryInterpretMathExpressionDist(Me, xy(0), x)) AndAlso
                                   (Units.TryParse(xy(1), hostPanel.LengthUnits, hostPanel.LengthUnits, y) OrElse TryInterpretMathExpressionDist(Me, xy(1), y)) Then

                retPoint.SetValues(x, y)

                Return ResponseTypeEnum.PointEntered

            Else

                e.ErrMsg = "Invalid entry: Enter an ordered pair of numbers separated by a comma."
                Return ResponseTypeEnum.Error

            End If
        End If
    End Function
#End Region

#Region "calculation methods"
    ''' <summary>
    ''' Evaluates arithmetic only if one of the operator characters is present. Plain values are
    ''' left to Units.TryParse. In English units, feet and inch marks are rewritten into arithmetic
    ''' before evaluation. Depending on AtomType, "2'+6in" becomes "2+6/12" (2.5) or "2*12+6" (30).
    ''' Non-numeric results are rejected.
    ''' </summary>
    Private Shared Function TryInterpretMathExpressionDist(ByVal csr As CadPanelCursor, ByVal s As String, ByRef retVal As Double) As Boolean

        Dim u As Units = csr.hostPanel.LengthUnits
        Dim hasOp As Boolean
        Dim x As Char
        For Each x In OpChars
            If s.Contains(x) Then
                hasOp = True
                Exit For
            End If
        Next

        If hasOp Then

            If u.Convention = Units.ConventionEnum.English Then
                If u.AtomType = 21 Then
                    s = s.Replace("'", "").Replace("in", "/12").Replace("""", "/12")
                Else
                    s = s.Replace("'", "*12").Replace("ft", "*12").Replace("""", "")
                End If
            End If

            Dim ex As New MathExpressions.MathExpression
            ex.InputString = s


            If ex.Evaluate Then
                Dim gvro As MathExpressions.GeneralValueReadOnly = ex.ValueReadOnly
                If gvro.ValueType <> MathExpressions.ValueTypeEnum.Number Then
                    Return False
                End If
                retVal = gvro.Number
                Return True
            End If

            Return False

        Else
            Return False

        End If

    End Function

#End Region

#Region "base point & distance constraint"
    ''' <summary>Applies the Double Base Point Constraint.</summary>
    ''' <param name="pointToConstrain">Identifies the point on which the constraint is being imposed.</param>
    ''' <returns>True if the constraint is successfully applied.</returns>
    Private Function ApplyDoubleBasePointConstraint(ByVal pointToConstrain As Vector2d) As Boolean
        Dim arcRad, arcRadDot As Double
        If lBasePointMode <> BasePointModeEnum.Double OrElse Not lAngleConstraint.Active Then Return False

        Dim arcDot As Double
        Dim v5, basePointRound1, basePointRound0T, unitDir As Vector2d
        Dim v8 As Vector2d = New Vector2d
        Dim basePointRoundAngle0 As Vector2d = New Vector2d
        Dim basePointRound0 As Vector2d = New Vector2d

        Dim vec3 As Vector2d = pointToConstrain - BasePoint
        unitDir = Vector2d.UnitVector(vec3)

        If vec3(0) * vec3(1) = 0 Then Exit Function

        If vec3(0) > 0 AndAlso vec3(1) > 0 Then
            arcRad = 0.0#
        ElseIf vec3(0) < 0 AndAlso vec3(1) > 0 Then
            arcRad = 1.5707963267948966
        ElseIf vec3(0) < 0 AndAlso vec3(1) < 0 Then
            arcRad = 3.1415926535897931
        ElseIf vec3(0) > 0 AndAlso vec3(1) < 0 Then
            arcRad = 4.71238898038469
        End If

        arcRad += hostPanel.ViewAngle

        For i As Integer = 0 To lAngleConstraint.NumberOfAngles
            v8.SetValues(Cos(arcRad), Sin(arcRad))
            arcDot = VectorBase.Dot(unitDir, v8)
            If arcRadDot < arcDot Then
                arcRadDot = arcDot
                Vector2d.Assign(v8, basePointRoundAngle0)
            End If
            arcRad += lAngleConstraint.IntervalRad
        Next

        basePointRound1 = BasePoint + VectorBase.Dot(vec3, basePointRoundAngle0) * basePointRoundAngle0

        ' The best dot is reset so the second base point's search starts fresh. The first search
        ' relied on the variable's default of zero.
        arcRadDot = 0.0#
        vec3 = pointToConstrain - basePoint1

        unitDir = Vector2d.UnitVector(vec3)

        If vec3(0) * vec3(1) = 0 Then Exit Function

        If vec3(0) > 0 AndAlso vec3(1) > 0 Then
            arcRad = 0.0#
        ElseIf vec3(0) < 0 AndAlso vec3(1) > 0 Then
            arcRad = 1.5707963267948966
        ElseIf vec3(0) < 0 AndAlso vec3(1) < 0 Then
            arcRad = 3.1415926535897931
        ElseIf vec3(0) > 0 AndAlso vec3(1) < 0 Then
            arcRad = 4.71238898038469
        End If

        arcRad += hostPanel.ViewAngle

        For i As Integer = 0 To lAngleConstraint.NumberOfAngles
            v8.SetValues(Cos(arcRad), Sin(arcRad))
            arcDot = VectorBase.Dot(unitDir, v8)
            If arcRadDot < arcDot Then
                arcRadDot = arcDot
                Vector2d.Assign(v8, basePointRound0)
            End If
            arcRad += lAngleConstraint.IntervalRad
        Next

        basePointRound0T = basePoint1 + VectorBase.Dot(vec3, basePointRound0) * basePointRound0


        v5 = Nothing

        ' Each line is passed as two points (the projected point and its base point) with Extend,
        ' so the test uses infinite lines rather than segments.
        If Vector2d.Intersection(basePointRound1, BasePoint, OnSegmentOptionEnum.Extend, basePointRound0T, basePoint1, OnSegmentOptionEnum.Extend, v5, 0.000001) = IntersectionResult.Point Then
            Vector2d.Assign(v5, pointToConstrain)
            Return True
        End If
        Return False

    End Function
#End Region

#Region "set tracking text"
    ''' <summary>
    ''' Builds the status label, for example "tracking: &lt;dx,dy&gt;    &lt;length&gt;
    ''' &lt;angle&gt; AS". The flag letters show which of the angle, rounding and snap constraints
    ''' are active. The vector and length run from the base point to the tracking point, while the
    ''' angle is ReturnAngle relative to ReferenceAngle. The text is empty unless the transactor has
    ''' both points.
    ''' </summary>
    Private Function GetTrackingText() As String
        Dim t As tTransactorConstrained = lTransactor
        If t.HasTrackingPoint AndAlso t.HasBasePoint Then

            Dim s As String = "tracking: "
            Dim flag As String
            Dim v12 As Vector2d = lTransactor.TrackingPoint - lTransactor.BasePoint
            Dim arcDist As Double = VectorBase.Magnitude(v12)
            Dim arcRad As Double = ReturnAngle

            s &= hostPanel.LengthFormatTracking.GetFormattedString(v12) & "    "
            s &= hostPanel.LengthFormatTracking.GetFormattedString(arcDist) & "    "
            s &= hostPanel.AngleFormatTracking.GetFormattedString(arcRad, CadPanel.RadianUnits)

            flag = ""
            If lAngleConstraint.Active Then flag &= "A"
            If lRoundingConstraint.Active Then flag &= "R"
            If lSnapConstraint.Active Then flag &= "S"
            If flag <> "" Then s &= " " & flag

            Return s
        End If

        Return ""
    End Function

#End Region

#Region "engage/disengage constraints"
    ''' <summary>
    ''' Created in Init and applied after the angle constraint in mouse moves and clicks. Console
    ''' entries skip rounding.
    ''' </summary>
    Private lRoundingConstraint As RoundingConstraintClass

    ''' <summary>
    ''' Created in Init. Its grip takes precedence over snapping in both CadPanel_MouseMove and
    ''' DoMouseEvent, and Disengage clears it.
    ''' </summary>
    Private lGripConstraint As GripConstraint

#End Region

End Class
