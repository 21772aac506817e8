' Runs an interactive command that draws a closed, five-vertex rectangular rebar outline from two
' picked points. A small options panel sets bar size, offset, end terminations and the stirrup
' flag. BeginTransaction opens the panel and waits for a first point. HandleEnteredData then
' creates the pending eRebar, fills it from the panel and hooks the tracking point, so each
' validated cursor move rebuilds the corners in TrackingPoint_Validated. A second entry closes the
' rebar and adds it to the current entity list, U returns to the first-point state, and Escape
' cancels, with every exit running through EndTransaction, which unhooks handlers, saves the panel
' settings and disposes the panel.
Imports MainClassLibrary

Public Class tRebarRect
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator, ItEditor

#Region "Protected Members"

    ''' <summary>
    ''' Current step of the pick sequence; HandleEnteredData branches on it, and
    ''' HandlesCharCommandInternal accepts U only in SecondPoint.
    ''' </summary>
    Protected mode As ModeEnum

    ''' <summary>
    ''' Unit axes of the rectangle; sideOrientation is kept as baseOrientation turned +90°, so (1,0)
    ''' pairs with (0,1). They start axis-aligned and change only when Ctrl is held during a
    ''' tracking update.
    ''' </summary>
    Protected sideOrientation As New Vector2d(0, +1)
    Protected baseOrientation As New Vector2d(+1, 0)
    ''' <summary>
    ''' Direction of baseOrientation in degrees, shown in the prompts; it stays 0 until a Ctrl-held
    ''' update sets it.
    ''' </summary>
    Protected angleInDegrees As Double

    Private editor As OptionsControl
    Private ignoreChange As Boolean
#End Region

#Region "Object Construction/Destruction"

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "RebarRect")

        lStatusMessage = "Draw rectangular rebar: "
        ' The tracking line is suppressed; the preview is the pending rebar's outline, rebuilt in
        ' TrackingPoint_Validated.
        Me.SuppressTrackingLine = True

    End Sub
#End Region

#Region "Protected Methods"

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' The panel must exist before the locked-layer check below, because EndTransaction writes
        ' its settings and disposes it.
        editor = New OptionsControl

        editor.Show(CadPanel, Me)

        editor.ReadSettings()
        ' Subscribed only after ReadSettings, so values loaded there never reach
        ' editor_SettingChanged; EndTransaction removes the handler again.
        AddHandler editor.SettingChanged, AddressOf editor_SettingChanged

        ' A locked layer ends the command at once as Failed; no pending entity exists yet, so
        ' NewEntity becomes Nothing.
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Return
        End If

        mode = ModeEnum.FirstPoint
        SetConsolePrompt("Select or enter first point: ")

    End Sub

    ''' <summary>
    ''' Copies one panel setting to the rebar being drawn and repaints. The sending control's Tag
    ''' holds its SettingEnum value, set in InitializeComponent, and picks the property. Before the
    ''' first point there is no pending entity, so the change is dropped here; HandleEnteredData
    ''' reads all panel values when it creates the rebar.
    ''' </summary>
    Private Sub editor_SettingChanged(sender As Object, e As EventArgs)

        If PendingEntity IsNot Nothing Then

            Select Case CType(CType(sender, Control).Tag, OptionsControl.SettingEnum)

                Case OptionsControl.SettingEnum.IsStirrup
                    PendingEntity.IsStirrup = editor.chkbIsStirrup.Checked
                Case OptionsControl.SettingEnum.Offset
                    PendingEntity.Offset = CType(editor.cobOffset.SelectedEnumValue, eRebar.OffsetEnum)
                Case OptionsControl.SettingEnum.Size
                    PendingEntity.Size = CInt(editor.cobSize.SelectedItem)
                Case OptionsControl.SettingEnum.Termination0
                    PendingEntity.Termination0 = CType(editor.cobTermination0.SelectedEnumValue, eRebar.TerminationTypeEnum)
                Case OptionsControl.SettingEnum.Termination1
                    PendingEntity.Termination1 = CType(editor.cobTermination1.SelectedEnumValue, eRebar.TerminationTypeEnum)

            End Select

            CadPanel.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Unhooks the tracking point, if any, and the panel, then saves and disposes the panel. It
    ''' hands the pending rebar, or Nothing, to NewEntity before clearing the base reference. editor
    ''' must not be Nothing on entry.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        If HasTrackingPoint Then
            RemoveHandler Me.TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If

        RemoveHandler editor.SettingChanged, AddressOf editor_SettingChanged

        editor.WriteSettings()
        editor.Dispose()
        editor = Nothing

        NewEntity = PendingEntity
        MyBase.PendingEntity = Nothing

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    ''' <summary>
    ''' Rebuilds the rectangle from BasePoint and TrackingPoint. Corners 1 and 3 are the base point
    ''' plus the displacement projected onto each axis. Example: base (0,0), tracking (3,4) and axes
    ''' (1,0) and (0,1) give corners (3,0) and (0,4).
    ''' </summary>
    Protected Overridable Sub TrackingPoint_Validated(sender As Object, e As EventArgs)

        Dim displacement = TrackingPoint - Me.BasePoint

        ' Ctrl aligns the base axis with the drag. A displacement of (3,4) gives axes (0.6,0.8)
        ' and (-0.8,0.6); the side projection is then zero, so corner 3 lands on the base point
        ' and the outline lies along the drag line.
        If My.Computer.Keyboard.CtrlKeyDown Then

            Vector2d.Assign(Vector2d.UnitVector(displacement), baseOrientation)
            sideOrientation.SetValues(-baseOrientation(1), baseOrientation(0))
            ' The result of Vector2d.Angle is converted from radians to degrees for the prompt.
            angleInDegrees = Vector2d.Angle(baseOrientation) * 180.0 / Math.PI

            SetConsolePrompt("Select or enter next point or enter U to undo or enter orientation angle (" + Units.GetFormattedString(angleInDegrees, "°", "#0.##") + "): ")

        End If

        Dim vertex0 = PendingEntity(0)
        Dim vertex1 = PendingEntity(1)
        Dim vertex3 = PendingEntity(3)
        Dim vertex4 = PendingEntity(4)

        ' Validation is off only for this write and is restored at once, so setting the corner
        ' does not go through the vertex's own validation.
        vertex1.CausesValidation = False
        Vector2d.Assign(Me.BasePoint + Vector2d.Dot(displacement, baseOrientation) * baseOrientation, vertex1)
        vertex1.CausesValidation = True

        vertex3.CausesValidation = False
        Vector2d.Assign(Me.BasePoint + Vector2d.Dot(displacement, sideOrientation) * sideOrientation, vertex3)
        vertex3.CausesValidation = True

        ' Vertex 4 repeats vertex 0 to close the loop; vertex 2 is not written here.
        Vector2d.Assign(vertex0, vertex4)

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Typed view of the base pending entity. CType throws InvalidCastException for anything other
    ''' than an eRebar and passes Nothing through; the property is read-only, so writes use
    ''' MyBase.PendingEntity.
    ''' </summary>
    Public ReadOnly Property PendingEntity() As eRebar
        Get
            Return CType(MyBase.PendingEntity, eRebar)
        End Get
    End Property

    Public Overrides ReadOnly Property SnapToPendingEntity() As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Enter is forwarded to the console so typed input is processed, and Escape cancels the
    ''' command. No value is assigned, so the function returns False in every case.
    ''' </summary>
    Public Function EditorProcessKeyDown(m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown

        Select Case CType(m.Msg, WM_MessageEnum)

            Case WM_MessageEnum.KeyDown

                Select Case CType(m.WParam, Keys)
                    Case Keys.Return
                        CadPanel.Console.ProcessWM_KeyDown(m)
                    Case Keys.Escape
                        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End Select

        End Select

    End Function
#End Region

#Region "Protected Methods"

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' Only an uppercase U while a rectangle is being tracked is claimed; in FirstPoint
            ' there is nothing to undo.
            Return mode = ModeEnum.SecondPoint AndAlso cmd = "U"c
        End Get
    End Property

    ''' <summary>
    ''' With Ctrl held and a base point set, draws an angle gauge: a line along ReferenceAngle as
    ''' long as the cursor distance, an arc of a quarter of that radius swept to the cursor angle,
    ''' and a 4-pixel circle on the cursor ray using the same 0.25 factor. A cursor 8 units away
    ''' puts both 2 units out.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(g As System.Drawing.Graphics)

        Dim arcRectangle As New RectangleF
        Dim arcStartAngle As Single
        Dim arcSweepAngle As Single

        Dim plfPoint0 As New PointF
        Dim plfPoint1 As New PointF

        If My.Computer.Keyboard.CtrlKeyDown AndAlso HasBasePoint Then

            Dim ptPoint1 = CadPanel.CursorCP.ReturnLocation

            Dim displacement = ptPoint1 - BasePoint

            Dim Rmag = VectorBase.Magnitude(displacement)

            ' A cursor on the base point has no direction, so nothing is drawn.
            If Rmag > 0.0 Then

                Dim R2rad = CadPanel.CursorCP.ReturnAngle()

                CadPanel.ToPCS(BasePoint, Rmag * 0.25, Me.ReferenceAngle, R2rad, arcRectangle, arcStartAngle, arcSweepAngle)

                ' DrawArc takes degrees, so sweeps of half a degree or less are skipped, and no
                ' gauge shows when the cursor lies along the reference angle.
                If Math.Abs(arcSweepAngle) > 0.5 Then

                    Dim angleVector As New Vector2d(Math.Cos(Me.ReferenceAngle), Math.Sin(Me.ReferenceAngle))

                    plfPoint0 = CadPanel.ToPCS(BasePoint)
                    plfPoint1 = CadPanel.ToPCS(BasePoint + angleVector * Rmag)

                    g.DrawLine(CadPanel.CursorCP.TrackingPen, plfPoint0, plfPoint1)
                    g.DrawArc(CadPanel.CursorCP.TrackingPen, arcRectangle, arcStartAngle, arcSweepAngle)

                    plfPoint0 = CadPanel.ToPCS(Vector2d.InterpolatedPoint(BasePoint, ptPoint1, 0.25))
                    g.DrawEllipse(CadPanel.CursorCP.TrackingPen, plfPoint0.X - 2, plfPoint0.Y - 2, 4, 4)

                End If

            End If

        End If

        MyBase.DrawTemp(g)

    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)

        If cmd = "U"c Then

            mode = ModeEnum.FirstPoint

            ' The handler must come off before TrackingPoint is cleared, because RemoveHandler
            ' needs the point object it was added to.
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            MyBase.PendingEntity = Nothing
            Me.BasePoint = Nothing
            TrackingPoint = Nothing

            SetConsolePrompt("Select or enter first point: ")

        End If

    End Sub

    Protected Friend Overrides Sub HandleEnteredData()

        Select Case mode

            Case ModeEnum.FirstPoint

                ' The rebar takes every panel value here, which covers changes made before this
                ' point that editor_SettingChanged had to drop.
                MyBase.PendingEntity = New eRebar(CadPanel.CurrentEntityList)
                PendingEntity.Open()
                PendingEntity.GripsVisible = True
                PendingEntity.Size = CInt(editor.cobSize.SelectedItem)
                PendingEntity.Offset = CType(editor.cobOffset.SelectedEnumValue, eRebar.OffsetEnum)
                PendingEntity.Termination0 = CType(editor.cobTermination0.SelectedEnumValue, eRebar.TerminationTypeEnum)
                PendingEntity.Termination1 = CType(editor.cobTermination1.SelectedEnumValue, eRebar.TerminationTypeEnum)
                PendingEntity.IsStirrup = editor.chkbIsStirrup.Checked

                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                ' BasePoint is a clone so it stays fixed while TrackingPoint follows later input.
                BasePoint = TrackingPoint.Clone()
                ' Five points: base, corner 1, tracking point, corner 3 and a closing point. The
                ' blank vectors are filled by the direct TrackingPoint_Validated call just below.
                PendingEntity.AddPointRange({BasePoint, New Vector2d, TrackingPoint, New Vector2d, New Vector2d})

                TrackingPoint_Validated(Me.TrackingPoint, New EventArgs)

                ' Hooked after the first rebuild, so each later validated tracking point reshapes
                ' the rectangle; HandleCharCommandInternal and EndTransaction unhook it.
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo or hold Shift key to change orientation angle (" +
                                    Units.GetFormattedString(angleInDegrees, "°", "#0.##") + "): ")

            Case ModeEnum.SecondPoint

                Dim s As String = ""
                Me.Suspend()
                PendingEntity.Close(s)
                ' A rebar found valid after Close is added with its grips hidden, inside an
                ' Open/Close pair on the current entity list; any other outcome ends as Failed.
                If PendingEntity.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    PendingEntity.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(PendingEntity)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "rebar added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "canceled.")
                End If

        End Select

    End Sub

#End Region

#Region "OptionsControl Class"

    ''' <summary>
    ''' Options panel shown during the command. Each input's Tag carries its SettingEnum value, and
    ''' each change is re-raised as SettingChanged with that input as the sender, so tRebarRect
    ''' knows which property to update.
    ''' </summary>
    Private Class OptionsControl
        Inherits TransctionEditorBase

        Friend Enum SettingEnum
            Size
            Termination0
            Termination1
            IsStirrup
            Offset
        End Enum

#Region "Members"

        Friend WithEvents cobSize As System.Windows.Forms.ComboBox
        Friend WithEvents cobTermination0 As ComboBoxEnum
        Friend WithEvents cobTermination1 As ComboBoxEnum
        Friend WithEvents cobOffset As ComboBoxEnum
        Friend WithEvents chkbIsStirrup As System.Windows.Forms.CheckBox
        Friend WithEvents lblOffset As System.Windows.Forms.Label
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label
#End Region

#Region "Control Framework"
        Private Sub InitializeComponent()
            Me.cobSize = New System.Windows.Forms.ComboBox()
            Me.cobOffset = New MainClassLibrary.ComboBoxEnum()
            Me.cobTermination0 = New MainClassLibrary.ComboBoxEnum()
            Me.chkbIsStirrup = New System.Windows.Forms.CheckBox()
            Me.lblOffset = New System.Windows.Forms.Label()
            Me.Label1 = New System.Windows.Forms.Label()
            Me.Label2 = New System.Windows.Forms.Label()
            Me.cobTermination1 = New MainClassLibrary.ComboBoxEnum()
            Me.Label3 = New System.Windows.Forms.Label()
            Me.SuspendLayout()
            '
            'cobSize
            '
            Me.cobSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobSize.FormattingEnabled = True
            Me.cobSize.Tag = CType(SettingEnum.Size, Object)
            Me.cobSize.Location = New System.Drawing.Point(81, 7)
            Me.cobSize.Name = "cobSize"
            Me.cobSize.Size = New System.Drawing.Size(121, 21)
            Me.cobSize.TabIndex = 0
            '
            'cobOffset
            '
            Me.cobOffset.DrawMode = System.Windows.Forms.DrawMode.Normal
            Me.cobOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobOffset.Tag = CType(SettingEnum.Offset, Object)
            Me.cobOffset.FormattingEnabled = True
            Me.cobOffset.ItemHeight = 36
            Me.cobOffset.Location = New System.Drawing.Point(81, 34)
            Me.cobOffset.Name = "cobOffset"
            Me.cobOffset.SelectedEnumValue = Nothing
            Me.cobOffset.Size = New System.Drawing.Size(121, 42)
            Me.cobOffset.TabIndex = 1
            '
            'cobTermination0
            '
            Me.cobTermination0.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
            Me.cobTermination0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobTermination0.Tag = CType(SettingEnum.Termination0, Object)
            Me.cobTermination0.FormattingEnabled = True
            Me.cobTermination0.ItemHeight = 36
            Me.cobTermination0.Location = New System.Drawing.Point(81, 82)
            Me.cobTermination0.Name = "cobTermination0"
            Me.cobTermination0.SelectedEnumValue = Nothing
            Me.cobTermination0.Size = New System.Drawing.Size(121, 42)
            Me.cobTermination0.TabIndex = 2
            '
            'cobTermination1
            '
            Me.cobTermination1.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
            Me.cobTermination1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobTermination1.FormattingEnabled = True
            Me.cobTermination1.ItemHeight = 36
            Me.cobTermination1.Location = New System.Drawing.Point(81, 130)
            Me.cobTermination1.Name = "cobTermination1"
            Me.cobTermination1.SelectedEnumValue = Nothing
            Me.cobTermination1.Size = New System.Drawing.Size(121, 42)
            Me.cobTermination1.TabIndex = 3
            Me.cobTermination1.Tag = CType(SettingEnum.Termination1, Object)
            '
            'chkbIsStirrup
            '
            Me.chkbIsStirrup.AutoSize = True
            Me.chkbIsStirrup.Location = New System.Drawing.Point(81, 182)
            Me.chkbIsStirrup.Name = "chkbIsStirrup"
            Me.chkbIsStirrup.Size = New System.Drawing.Size(56, 17)
            Me.chkbIsStirrup.TabIndex = 4
            Me.chkbIsStirrup.Text = "Stirrup"
            Me.chkbIsStirrup.UseVisualStyleBackColor = True
            Me.chkbIsStirrup.Tag = CType(SettingEnum.IsStirrup, Object)
            '
            'lblOffset
            '
            Me.lblOffset.AutoSize = True
            Me.lblOffset.Location = New System.Drawing.Point(7, 37)
            Me.lblOffset.Name = "lblOffset"
            Me.lblOffset.Size = New System.Drawing.Size(68, 13)
            Me.lblOffset.TabIndex = 4
            Me.lblOffset.Text = "Offset"
            '
            'Label1
            '
            Me.Label1.AutoSize = True
            Me.Label1.Location = New System.Drawing.Point(7, 85)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(68, 13)
            Me.Label1.TabIndex = 4
            Me.Label1.Text = "Termination0"
            '
            'Label2
            '
            Me.Label2.AutoSize = True
            Me.Label2.Location = New System.Drawing.Point(7, 133)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(68, 13)
            Me.Label2.TabIndex = 5
            Me.Label2.Text = "Termination1"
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
            'OptionsControl
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.Label3)
            Me.Controls.Add(Me.Label2)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.chkbIsStirrup)
            Me.Controls.Add(Me.cobTermination1)
            Me.Controls.Add(Me.cobTermination0)
            Me.Controls.Add(Me.lblOffset)
            Me.Controls.Add(Me.cobOffset)
            Me.Controls.Add(Me.cobSize)
            Me.Name = "OptionsControl"
            Me.Size = New System.Drawing.Size(213, 208)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
#End Region

#Region "Control Hooks"

        ''' <summary>
        ''' Fills the size and enum lists and sets the defaults: size 5, Center offset, no
        ''' terminations, not a stirrup. Both termination lists get owner-draw handlers, the first
        ''' built with True and the second with False; cobOffset uses normal drawing and gets none.
        ''' </summary>
        Public Sub New()

            InitializeComponent()
            Me.Name = "RebarOptionsControl"

            ' Sizes are boxed Integers, so CInt(SelectedItem) reads them directly and SelectedItem
            ' = 5 matches the boxed 5.
            cobSize.Items.AddRange(New Object() {3, 4, 5, 6, 7, 8, 9, 10, 11, 14, 18})

            Me.cobOffset.SetUINames(GetType(eRebar.OffsetEnum))
            Me.cobTermination0.SetUINames(GetType(eRebar.TerminationTypeEnum))
            Me.cobTermination1.SetUINames(GetType(eRebar.TerminationTypeEnum))

            cobSize.SelectedItem = 5
            cobOffset.SelectedEnumValue = eRebar.OffsetEnum.Center
            cobTermination0.SelectedEnumValue = eRebar.TerminationTypeEnum.None
            cobTermination1.SelectedEnumValue = eRebar.TerminationTypeEnum.None
            chkbIsStirrup.Checked = False

            Dim o0 As New RebarTerminationDrawItemHandler(True)
            AddHandler Me.cobTermination0.DrawItem, AddressOf o0.DrawItem
            Dim o1 As New RebarTerminationDrawItemHandler(False)
            AddHandler Me.cobTermination1.DrawItem, AddressOf o1.DrawItem

        End Sub
#End Region

#Region "Misc Handlers"

        ''' <summary>
        ''' SelectionChangeCommitted fires only for user selections, while CheckedChanged also fires
        ''' when code sets Checked.
        ''' </summary>
        Private Sub Misc_Changed(sender As Object, e As EventArgs) Handles cobOffset.SelectionChangeCommitted, cobTermination0.SelectionChangeCommitted, cobTermination1.SelectionChangeCommitted, cobSize.SelectionChangeCommitted, chkbIsStirrup.CheckedChanged
            RaiseEvent SettingChanged(sender, e)
        End Sub
        Public Event SettingChanged As EventHandler
#End Region

        Public Overrides ReadOnly Property ConsolePreProcessKeyMessages() As Boolean
            Get
                Return True
            End Get
        End Property

    End Class
#End Region

#Region "ModeEnum Enumeration"

    Protected Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum
#End Region

#Region "ItCreator Implementation"

    ''' <summary>
    ''' Reports the one entity class this command creates, looked up by the eRebar.cRebar type.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim ec(0) As eEntity.cEntity
            ec(0) = CadPanel.GetEntityClass(GetType(eRebar.cRebar))
            Return ec
        End Get
    End Property

#End Region

#Region "ItCommand Implementation"

    Private lCommands() As String = {"RebarRect", "rbr"}

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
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
            Return My.Resources.Icon_Rebar
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw rebar."
        End Get
    End Property

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

#End Region

End Class
