' Provides interactive drawing commands for a CAD panel: a vertical ray, a rebar cross-section
' placed at one point, a free-hand sketch, and a spline built point by point. The rebar, sketch
' and spline commands work as transactions. BeginTransaction fails if the current layer is locked,
' shows it if it is off or frozen, and sets up state. Mouse, console Enter/Escape, the "U"
' character command and entered data then build a pending entity. EndTransaction clears that state
' before handing the result to the base class. Each finished entity goes into the current entity
' list through an Open, Add, Close sequence, and each command exposes its command strings, icon,
' tip text and, for most, a category and an Enabled flag.
Imports MainClassLibrary

#Region "tRayVertical"
''' <summary>
''' Command that draws a vertical ray through the tracking point's x coordinate, with the rest of
''' the ray behaviour inherited from tRay.
''' </summary>
Public Class tRayVertical

    Inherits tRay

    Sub New(cp As CadPanel)
        MyBase.New(cp, "RayVertical", "Draw vertical ray: ")
    End Sub

    ''' <summary>
    ''' The ray runs from the lower of the view limit's bottom and the entity extents' bottom to the
    ''' higher of the two tops, so it covers both the visible area and every entity. For example,
    ''' with a view bottom of -10 and an extents bottom of -50, Point0 gets y = -50.
    ''' </summary>
    Protected Overrides Sub AssignRayPoints()
        Dim lt As Layout = CadPanel.CurrentLayout
        Ray.Point0(0) = TrackingPoint(0)
        Ray.Point0(1) = Math.Min(lt.ViewLimit.Bottom, lt.EntityList.Extents.Bottom)
        Ray.Point1(0) = TrackingPoint(0)
        Ray.Point1(1) = Math.Max(lt.ViewLimit.Top, lt.EntityList.Extents.Top)
    End Sub

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Draw vertical ray"
        End Get
    End Property

    ''' <summary>
    ''' Either string in this array starts the command from the console.
    ''' </summary>
    Private lCommands As String() = {"RayVertical", "vr"}
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_RayVertical
        End Get
    End Property

End Class
#End Region

#Region "tRebarSect"
''' <summary>
''' Places a single rebar cross-section at a picked point, with size and termination chosen in a
''' small options control that stays open for the whole transaction.
''' </summary>
Public Class tRebarSect

    Inherits tTransactorConstrained
    Implements ItCommand
    Implements ItCreator
    Implements ItEditor

    '_______________________________________________________________________________________________________________
    'OptionsControl
    Private Class OptionsControl

        Inherits TransctionEditorBase

        Friend WithEvents cobSize As System.Windows.Forms.ComboBox
        Friend WithEvents cobTermination As MainClassLibrary.ComboBoxEnum
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label

        Public Event SettingChanged As EventHandler

        ''' <summary>
        ''' Each combo box stores one of these values in its Tag, so the single SettingChanged
        ''' handler can tell which setting the user changed.
        ''' </summary>
        Friend Enum SettingEnum
            Size
            Termination
        End Enum

        Private Sub InitializeComponent()
            Me.cobSize = New System.Windows.Forms.ComboBox()
            Me.cobTermination = New MainClassLibrary.ComboBoxEnum()
            Me.Label1 = New System.Windows.Forms.Label()
            Me.Label3 = New System.Windows.Forms.Label()
            Me.SuspendLayout()
            '
            'cobSize
            '
            Me.cobSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobSize.FormattingEnabled = True
            Me.cobSize.Location = New System.Drawing.Point(81, 7)
            Me.cobSize.Name = "cobSize"
            Me.cobSize.Size = New System.Drawing.Size(121, 21)
            Me.cobSize.TabIndex = 0
            Me.cobSize.Tag = SettingEnum.Size
            '
            'cobTermination
            '
            Me.cobTermination.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobTermination.FormattingEnabled = True
            Me.cobTermination.ItemHeight = 13
            Me.cobTermination.Location = New System.Drawing.Point(81, 34)
            Me.cobTermination.Name = "cobTermination"
            Me.cobTermination.SelectedEnumValue = Nothing
            Me.cobTermination.Size = New System.Drawing.Size(121, 21)
            Me.cobTermination.TabIndex = 2
            Me.cobTermination.Tag = SettingEnum.Termination
            '
            'Label1
            '
            Me.Label1.AutoSize = True
            Me.Label1.Location = New System.Drawing.Point(7, 37)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(62, 13)
            Me.Label1.TabIndex = 4
            Me.Label1.Text = "Termination"
            '
            'Label3
            '
            Me.Label3.AutoSize = True
            Me.Label3.Location = New System.Drawing.Point(7, 10)
            Me.Label3.Name = "Label3"
            Me.Label3.Size = New System.Drawing.Size(27, 13)
            Me.Label3.TabIndex = 6
            Me.Label3.Text = "Size"
            '
            'UserControl1
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.Label3)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.cobTermination)
            Me.Controls.Add(Me.cobSize)
            Me.Name = "UserControl1"
            Me.Size = New System.Drawing.Size(213, 65)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

        ''' <summary>
        ''' The size list holds plain integers from 3 to 18, and the defaults are size 5 and no
        ''' termination. These values are set in code, so they do not fire SelectionChangeCommitted
        ''' and do not raise SettingChanged.
        ''' </summary>
        Sub New()
            InitializeComponent()
            Name = "RebarSectOptionsControl"
            cobSize.Items.AddRange({3, 4, 5, 6, 7, 8, 9, 10, 11, 14, 18})
            Me.cobTermination.SetUINames(GetType(eRebarSect.TerminationTypeEnum))
            cobSize.SelectedItem = 5
            cobTermination.SelectedEnumValue = eRebar.TerminationTypeEnum.None
        End Sub

        ''' <summary>
        ''' SelectionChangeCommitted fires only when the user picks an item, so this handler
        ''' forwards user choices to the owning command and ignores programmatic changes.
        ''' </summary>
        Private Sub Misc_Changed(sender As Object, e As EventArgs) Handles _
            cobSize.SelectionChangeCommitted,
            cobTermination.SelectionChangeCommitted

            RaiseEvent SettingChanged(sender, e)

        End Sub

    End Class
    '_______________________________________________________________________________________________________________

    Private editor As OptionsControl

    ''' <summary>
    ''' Typed view of PendingEntity, which is Nothing until BeginTransaction creates the rebar.
    ''' </summary>
    Private ReadOnly Property Rebar As eRebarSect
        Get
            Return PendingEntity
        End Get
    End Property

    ''' <summary>
    ''' The editor is created before the locked-layer check because EndTransaction, which runs on
    ''' that failure path, removes the editor's handler, writes its settings and disposes it.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)

        'editor
        editor = New OptionsControl
        editor.Show(CadPanel, Me)
        ' Restores stored settings, paired with WriteSettings in EndTransaction, so the size and
        ' termination read below can carry over from a previous use of the command.
        editor.ReadSettings()

        ' TrackingPoint is taken from the cursor's constrained location, and its Validated event
        ' is what moves the rebar preview.
        TrackingPoint = CadPanel.CursorCP.ConstrainedLocation
        AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        AddHandler editor.SettingChanged, AddressOf editor_SettingChanged

        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer,
                                True, 'Show
                                False, 'Unlock
                                False) 'MakeCurrent
            End If
        End If

        PendingEntity = New eRebarSect(CadPanel.CurrentEntityList)
        Rebar.Open()
        ' Vector2d.Assign copies its first argument into its second, so the new rebar starts at
        ' the cursor's return location.
        Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Rebar.Location)
        Rebar.Size = editor.cobSize.SelectedItem
        Rebar.Termination = editor.cobTermination.SelectedEnumValue

        SetConsolePrompt("Select or enter point: ")

    End Sub

    ''' <summary>
    ''' While focus is in the options control, Enter is passed to the console so it still finishes
    ''' the command as entered data, and Escape cancels the transaction.
    ''' </summary>
    Public Function EditorProcessKeyDown(m As System.Windows.Forms.Message) As Boolean _
    Implements ItEditor.EditorProcessKeyDown

        Select Case CType(CUInt(m.Msg), WM_MessageEnum)
            Case WM_MessageEnum.KeyDown
                Dim keyCode As Windows.Forms.Keys = CType(CInt(m.WParam), Windows.Forms.Keys)
                Select Case keyCode
                    Case Windows.Forms.Keys.Enter
                        CadPanel.Console.ProcessWM_KeyDown(m)
                    Case Windows.Forms.Keys.Escape
                        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End Select
        End Select

    End Function

    ''' <summary>
    ''' This handler ignores changes when no rebar exists. After a size change, the termination
    ''' combo is reloaded from the entity's Termination to keep the two in step. The panel is then
    ''' repainted so the preview shows the new setting.
    ''' </summary>
    Private Sub editor_SettingChanged(sender As Object, e As EventArgs)

        If Rebar IsNot Nothing Then
            Select Case CType(DirectCast(sender, Control).Tag, OptionsControl.SettingEnum)
                Case OptionsControl.SettingEnum.Size
                    Rebar.Size = editor.cobSize.SelectedItem
                    editor.cobTermination.SelectedEnumValue = Rebar.Termination
                Case OptionsControl.SettingEnum.Termination
                    Rebar.Termination = editor.cobTermination.SelectedEnumValue
            End Select
            CadPanel.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Handlers are detached before the editor is disposed and released. On success, the location
    ''' is copied once more from the cursor, and the rebar is closed before it is added to the
    ''' entity list.
    ''' </summary>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        RemoveHandler editor.SettingChanged, AddressOf editor_SettingChanged
        editor.WriteSettings()
        editor.Dispose()
        editor = Nothing
        If result = TransactorResultEnum.Successful Then
            Dim msg_ As String = ""
            Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Rebar.Location)
            Rebar.Close(msg_)
            CadPanel.CurrentEntityList.Open()
            CadPanel.CurrentEntityList.Add(Rebar)
            CadPanel.CurrentEntityList.Close()
        End If
        NewEntity = PendingEntity
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' One point is all the rebar needs, so any entered data completes the command.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        EndTransaction(TransactorResultEnum.Successful, "rebar added.")
    End Sub

    Sub New(cp As CadPanel)
        MyBase.New(cp, "RebarSect")
        lStatusMessage = "Draw rebar cross-section: "
    End Sub

    ''' <summary>
    ''' Copies each validated tracking point into the rebar's location so the preview follows the
    ''' constrained cursor.
    ''' </summary>
    Private Sub TrackingPoint_Validated(sender As Object, e As EventArgs)
        Vector2d.Assign(TrackingPoint, Rebar.Location)
    End Sub

    '_______________________________________________________________________________________________________________
    'ItCreator

    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {CadPanel.GetEntityClass(GetType(ePoint.cPoint))}
        End Get
    End Property

    '_______________________________________________________________________________________________________________
    'ItCommand implementation
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Create
        End Get
    End Property

    Private lCommands As String() = {"RebarSect", "rbs"}
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Private lEnabled As Boolean = True
    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, including when the value does not
    ''' change.
    ''' </summary>
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_RebarSect
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw rebar cross-section."
        End Get
    End Property

End Class
#End Region

#Region "tSketch"
''' <summary>
''' Free-hand sketch: each press-drag-release of the left button becomes a polyline, or a circle for
''' a bare click, and the command keeps running until right-click, Enter or Escape.
''' </summary>
Public Class tSketch
    'free hand sketch command

    Inherits tTransactorFree
    Implements ItCommand

    Friend Sub New(cp As CadPanel)
        MyBase.New(cp, "Sketch")
        lMonitorSelected = False
        lStatusMessage = "Free-hand sketch: "
    End Sub

    ''' <summary>
    ''' Position of the mouse-down for the current stroke, cleared on mouse-up and at the end of the
    ''' transaction.
    ''' </summary>
    Private basePoint As Vector2d
    ''' <summary>
    ''' Vertices collected for the stroke in progress, always starting with the mouse-down point.
    ''' </summary>
    Private currentFigure As New List(Of Vector2d)
    Private isTracking As Boolean
    ''' <summary>
    ''' Spacing threshold set in BeginTransaction to AnnotationScale / 1000. For example, a scale of
    ''' 100 gives 0.1. It is used as the vertex spacing, the click tolerance (a tenth of it) and the
    ''' circle radius.
    ''' </summary>
    Private minDist As Double
    ''' <summary>
    ''' Entities created in this transaction, used for the "U" undo and for the count reported at
    ''' the end.
    ''' </summary>
    Private entsAdded As New List(Of eEntity)
    Private trackingPoint As Vector2d

    ''' <summary>
    ''' A left press starts a stroke and captures the mouse so the release is received even outside
    ''' the panel. A right press between strokes ends the command: one entity is reported as
    ''' Successful, several are reported with their count as Canceled, and none cancels.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
        'track the mouse position while key is held down

        If e.Button = MouseButtons.Left Then
            basePoint = CadPanel.CursorCP.LocationWCS
            trackingPoint = basePoint.Clone
            currentFigure.Add(trackingPoint.Clone)
            isTracking = True
            CadPanel.Capture = True
            CadPanel.Refresh()
            ResetStatus()
        ElseIf e.Button = Windows.Forms.MouseButtons.Right AndAlso Not isTracking Then
            If entsAdded.Count > 0 Then
                If entsAdded.Count = 1 Then
                    EndTransaction(TransactorResultEnum.Successful, "(1) entity added.")
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "(" & entsAdded.Count.ToString & ") entities added.")
                End If
            Else
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' A vertex is appended only when the cursor is more than minDist from the last vertex. With
    ''' minDist 0.1, a move of 0.05 adds nothing.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)

        If isTracking Then
            Vector2d.Assign(CadPanel.CursorCP.LocationWCS, trackingPoint)
            If Vector2d.Distance(currentFigure.Last, trackingPoint) > minDist Then
                currentFigure.Add(trackingPoint.Clone)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A stroke that still has only its start point and ends within a tenth of minDist is treated
    ''' as a click. For example, with minDist 0.1, a final distance of 0.005 is at or under 0.01, so
    ''' it becomes a circle. Otherwise the release point is appended, unless it is that close to the
    ''' last vertex, and the vertices become a polyline.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)

        If isTracking Then
            Dim hyp As Double = Vector2d.Distance(currentFigure.Last, trackingPoint)
            If currentFigure.Count = 1 AndAlso hyp <= minDist * 0.1 Then
                'draw a circle
                Dim el As EntityList = CadPanel.CurrentEntityList
                Dim cir As New eCircle(el)
                cir.Open()
                Vector2d.Assign(currentFigure(0), cir.Center)
                cir.Radius = minDist
                Dim msg_ = ""
                ' If Close fails, the entity is not added and Close's message is shown in the
                ' status line.
                If cir.Close(msg_) Then
                    el.Open()
                    el.Add(cir)
                    el.Close()
                    entsAdded.Add(cir, False)
                Else
                    Me.AppendStatusMessage(msg_)
                End If
            Else
                If hyp > minDist * 0.1 Then currentFigure.Add(trackingPoint.Clone)
                Dim el As EntityList = CadPanel.CurrentEntityList
                Dim pline As New ePolyline(el)
                pline.Open()
                pline.AddPointRange(currentFigure)
                Dim msg_ = ""
                If pline.Close(msg_) Then
                    el.Open()
                    el.Add(pline)
                    el.Close()
                    entsAdded.Add(pline, False)
                Else
                    Me.AppendStatusMessage(msg_)
                End If
            End If
            ' Stroke state is reset and capture released so the next left press starts a new
            ' figure. The base handler still runs afterwards.
            currentFigure.Clear()
            CadPanel.Capture = False
            isTracking = False
            trackingPoint = Nothing
            basePoint = Nothing
        End If
        MyBase.CadPanel_MouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' Draws the stroke in progress in panel coordinates with the current layer's
    ''' temporary-selection pen. It waits for two points because Graphics.DrawLines needs at least
    ''' two.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(g As Graphics)

        MyBase.DrawTemp(g)
        If isTracking AndAlso currentFigure.Count > 1 Then
            Dim args As New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, _
                                DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp,
                                CadPanel.DisplayAlternateColors, CadPanel.BackColor)
            Dim p As Pen = Layer.GetPen(CadPanel.CurrentLayer, Layer.PenTypeEnum.SelectedTemp, args)
            Dim pts(currentFigure.Count - 1) As PointF
            For i As Integer = 0 To pts.Length - 1
                pts(i) = CadPanel.ToPCS(currentFigure(i))
            Next
            g.DrawLines(p, pts)
        End If

    End Sub

    ''' <summary>
    ''' Removes from the current entity list the entity that Pop takes off entsAdded.
    ''' HandlesCharCommandInternal accepts "U" only when that list is not empty.
    ''' </summary>
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)

        Select Case cmd
            Case "U"c
                Dim ent As eEntity = entsAdded.Pop
                Dim el As EntityList = CadPanel.CurrentEntityList
                el.Open()
                el.Remove(ent)
                el.Close()
                AppendStatusMessage("removed last entity")
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' "U" is claimed only while there is a sketched entity to undo.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            Select Case cmd
                Case "U"c
                    If entsAdded.Count > 0 Then
                        Return True
                    End If
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Enter ends the command the same way as a right-click. Escape during a stroke discards only
    ''' that stroke; otherwise it cancels the command.
    ''' </summary>
    Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If entsAdded.Count > 0 Then
                    If entsAdded.Count = 1 Then
                        EndTransaction(TransactorResultEnum.Successful, "(1) entity added.")
                    Else
                        EndTransaction(TransactorResultEnum.Canceled, "(" & entsAdded.Count.ToString & ") entities added.")
                    End If
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
            Case ConsoleControlEnum.Escape
                If isTracking Then
                    isTracking = False
                    currentFigure.Clear()
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
        End Select
    End Sub

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer,
                                True, 'Show
                                False, 'Unlock
                                False) 'MakeCurrent
            End If
        End If
        ' The threshold scales with the annotation scale, so point spacing and the click circle
        ' keep the same relative size.
        minDist = CadPanel.CurrentEntityList.AnnotationScale / 1000
    End Sub

    ''' <summary>
    ''' Stroke state and the list of added entities are cleared so the command starts empty the next
    ''' time it runs.
    ''' </summary>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        trackingPoint = Nothing
        basePoint = Nothing
        isTracking = False
        entsAdded.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    '_______________________________________________________________________________________________________
    'ItCommand implementation
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Create
        End Get
    End Property

    Private lCommands As String() = {"Sketch", "sk"}
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Private lEnabled As Boolean = True
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon16_Pencil
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Free-hand sketch."
        End Get
    End Property

End Class
#End Region

#Region "tSpline"
''' <summary>
''' Builds a spline one entered point at a time. The spline always carries one extra trailing point
''' that follows the cursor as a live preview.
''' </summary>
Public Class tSpline
    'Draw Spline command

    Inherits tTransactorConstrained
    Implements ItCommand
    Implements ItCreator

    ''' <summary>
    ''' Number of points the user has fixed. The spline holds lPointCount + 1 points, the last being
    ''' the moving tracking point.
    ''' </summary>
    Private lPointCount As Integer

    Sub New(cp As CadPanel)
        MyBase.New(cp, "Spline")
        lStatusMessage = "Draw Spline: "
        ' The spline's own trailing point already previews the next segment, so the tracking line
        ' is switched off.
        SuppressTrackingLine = True
    End Sub

    Private ReadOnly Property Spline As eSpline
        Get
            Return PendingEntity
        End Get
    End Property

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        NewEntity = PendingEntity
        lPointCount = 0
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer,
                                True, 'Show
                                False, 'Unlock
                                False) 'MakeCurrent
            End If
        End If
        SetConsolePrompt("Select or enter first point: ")
    End Sub

    ''' <summary>
    ''' Enter before any point cancels. Otherwise the trailing cursor point is removed before
    ''' closing. For example, three entered points give four spline points, and three remain. The
    ''' spline is added only if it is valid after Close, and a failure reports Close's message.
    ''' </summary>
    Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If Spline Is Nothing Then
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                    Exit Sub
                End If
                Dim v As ReadOnlyList(Of Vector2d) = Spline.Points
                Spline.RemovePoint(v(v.Count - 1))
                Dim msg_ As String
                msg_ = ""
                Me.Suspend()
                Spline.Close(msg_)
                If Spline.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    ' Grips turned on while drawing are hidden before the spline joins the entity
                    ' list.
                    Spline.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Spline)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "spline added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & msg_)
                End If

            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub

    ''' <summary>
    ''' Undo with one fixed point discards the whole pending spline and returns to the first-point
    ''' prompt. Otherwise the trailing point is removed, and the last remaining point becomes the
    ''' tracking point, moved to the constrained cursor. For example, [A,B,C,T] becomes [A,B,C] with
    ''' C moving, and the count drops from 3 to 2.
    ''' </summary>
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)

        Select Case cmd
            Case "U"c
                If lPointCount = 1 Then
                    PendingEntity = Nothing
                    BasePoint = Nothing
                    TrackingPoint = Nothing
                    SetConsolePrompt("Select or enter first point: ")
                Else
                    Dim pts As ReadOnlyList(Of Vector2d) = Spline.Points
                    Spline.RemovePoint(pts.Last)
                    BasePoint = pts(1, True)
                    TrackingPoint = pts(pts.Count - 1)
                    Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                    SetConsolePrompt("Select or enter next point or enter U to undo: ")
                End If
                lPointCount -= 1
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' The first entry creates the spline and adds the picked point as the fixed start. Every entry
    ''' then fixes the previous tracking point and appends a new tracking point from the cursor, so
    ''' the count and the point list grow together.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()

        If lPointCount = 0 Then
            'first point
            PendingEntity = New eSpline(CadPanel.CurrentEntityList)
            Spline.Open()
            Spline.GripsVisible = True
            BasePoint = CadPanel.CursorCP.ReturnLocation
            Spline.AddPoint(BasePoint)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        Else
            BasePoint = TrackingPoint
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If

        TrackingPoint = CadPanel.CursorCP.ReturnLocation
        Spline.AddPoint(TrackingPoint)
        lPointCount += 1

    End Sub

    ''' <summary>
    ''' "U" is claimed only when at least one point has been entered, since there is nothing to undo
    ''' before that.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            Select Case cmd
                Case "U"c
                    If lPointCount > 0 Then
                        Return True
                    End If
                Case Else
            End Select
            Return False
        End Get
    End Property

    '_______________________________________________________________________________________________________________
    'implemnetaion: ItCreator
    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {CadPanel.GetEntityClass(GetType(eSpline.cSpline))}
        End Get
    End Property

    '_______________________________________________________________________________________________________
    'ItCommand implementation
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Create
        End Get
    End Property

    Private lCommands As String() = {"Spline", "sp", "spl"}
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Private lEnabled As Boolean = True
    ''' <summary>
    ''' As in the other commands, setting Enabled always raises EnabledChanged.
    ''' </summary>
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Spline
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw Spline"
        End Get
    End Property

End Class

#End Region
