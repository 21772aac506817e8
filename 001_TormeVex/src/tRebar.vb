' Implements an interactive rebar-drawing command. When a transaction begins it opens an options
' panel, builds a pending rebar point by point from entered data, and commits the rebar to the
' current entity list on Enter. The nested options control forwards every option edit as
' SettingChanged, and the outer class copies the changed value onto the pending rebar. lPointCount
' decides whether entered data starts a new rebar and how 'U' undoes. EndTransaction detaches the
' handler, calls WriteSettings and disposes the panel, so every path out of a transaction goes
' through it.
Imports TormeVex.CadPanel
Imports MainClassLibrary

Partial Public Class tRebar
    Inherits tTransactorConstrained
    Implements ItCreator, ItEditor

    Partial Private Class OptionsControl
        Inherits TransctionEditorBase

        ''' <summary>
        ''' editor_SettingChanged casts the sender control's Tag to this enum, so each option
        ''' control's Tag must hold its matching value.
        ''' </summary>
        Friend Enum SettingEnum
            Size
            Termination0
            Termination1
            IsStirrup
            Offset
        End Enum

        Public Event SettingChanged As EventHandler

        Public Sub New()

            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            Me.Name = "RebarOptionsControl"
            ' Add any initialization after the InitializeComponent() call.
            cobSize.Items.AddRange(New Object() {3, 4, 5, 6, 7, 8, 9, 10, 11, _
                        14, 18})
            cobOffset.SetUINames(GetType(eRebar.OffsetEnum))
            cobTermination0.SetUINames(GetType(eRebar.TerminationTypeEnum))
            cobTermination1.SetUINames(GetType(eRebar.TerminationTypeEnum))
            ' SelectedItem is matched by value, so this default must be one of the integers added
            ' to the size list above.
            Me.cobSize.SelectedItem = 5
            Me.cobOffset.SelectedEnumValue = eRebar.OffsetEnum.Center
            Me.cobTermination0.SelectedEnumValue = eRebar.TerminationTypeEnum.None
            Me.cobTermination1.SelectedEnumValue = eRebar.TerminationTypeEnum.None
            Me.chkbIsStirrup.Checked = False
            ' Each termination combo gets its own handler instance, built with True and False
            ' respectively; the DrawItem subscriptions keep them alive.
            Dim tdt0 As New RebarTerminationDrawItemHandler(True)
            Dim tdt1 As New RebarTerminationDrawItemHandler(False)
            AddHandler cobTermination0.DrawItem, AddressOf tdt0.DrawItem
            AddHandler cobTermination1.DrawItem, AddressOf tdt1.DrawItem

        End Sub

        ''' <summary>
        ''' SelectionChangeCommitted fires only for user selections, so the combo defaults set in
        ''' the constructor raise nothing; CheckedChanged fires on any change of Checked.
        ''' </summary>
        Private Sub Misc_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobSize.SelectionChangeCommitted, cobTermination0.SelectionChangeCommitted, cobTermination1.SelectionChangeCommitted, cobOffset.SelectionChangeCommitted, chkbIsStirrup.CheckedChanged
            RaiseEvent SettingChanged(sender, e)
        End Sub

        Public Overrides ReadOnly Property ConsolePreProcessKeyMessages() As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

    Private editor As OptionsControl
    Private ignoreChange As Boolean
    ''' <summary>
    ''' Counts points entered in this transaction; the pending rebar always holds one more, the
    ''' trailing tracking point that follows the cursor.
    ''' </summary>
    Private lPointCount As Integer
    ''' <summary>
    ''' Console command names that start this command.
    ''' </summary>
    Private lCommands() As String = New String() {"Rebar", "rb"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As EventHandler Implements TormeVex.ItCommand.EnabledChanged

    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements TormeVex.ItCreator.EntityClassesCreated
        Get
            Dim x() As eEntity.cEntity = {CadPanel.GetEntityClass(GetType(eRebar.cRebar))}
            Return x
        End Get
    End Property

    ' this function will be called when a key is pressed:
    ' you have to return True if you want to handle the keypress, false if not.
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' 'U' is claimed only once a point exists, so an undo with nothing to undo is not
            ' consumed here.
            Return lPointCount > 0 AndAlso cmd = "U"c
        End Get
    End Property

    Private ReadOnly Property Rebar() As eRebar
        Get
            Return PendingEntity
        End Get
    End Property

    ''' <summary>
    ''' The panel is created before the layer check, so a locked layer still ends through
    ''' EndTransaction, which disposes it.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        editor = New OptionsControl
        editor.Show(CadPanel, Me)
        editor.ReadSettings()
        AddHandler editor.SettingChanged, AddressOf editor_SettingChanged
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            SetConsolePrompt("Select or enter first point: ")
        End If
    End Sub

    ''' <summary>
    ''' Escape cancels the transaction; Enter is handed to the console's key handling rather than
    ''' handled here.
    ''' </summary>
    Public Function EditorProcessKeyDown(ByVal m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
        Dim uMsg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
        If uMsg = WM_MessageEnum.KeyDown Then
            Dim wParam As Keys = CType(m.WParam, Keys)
            Select Case wParam
                Case Keys.Escape : Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                Case Keys.Enter
                    CadPanel.Console.ProcessWM_KeyDown(m)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Resetting lPointCount makes the next entered data start a new rebar; NewEntity receives
    ''' whatever PendingEntity holds, which is Nothing if no point was entered.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        RemoveHandler editor.SettingChanged, AddressOf editor_SettingChanged
        editor.WriteSettings()
        editor.Dispose()
        editor = Nothing
        lPointCount = 0
        NewEntity = PendingEntity
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If Rebar Is Nothing Then
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                    Exit Sub
                Else
                    ' The last point is the tracking point, not an entered one. For example,
                    ' entered points A and B give A, B, tracking; removing the last leaves A, B to
                    ' close.
                    Dim lPoints As ReadOnlyList(Of Vector2d) = Rebar.Points
                    Rebar.RemovePoint(lPoints(lPoints.Count - 1))
                    Dim lReturnMsg As String = ""
                    Suspend()
                    ' Close may write a reason into lReturnMsg, which is appended to the failure
                    ' message below.
                    Rebar.Close(lReturnMsg)
                    If Rebar.IsValid Then
                        ' The add is bracketed by Open and Close on the entity list; grips are
                        ' hidden first so the stored rebar does not show them.
                        CadPanel.CurrentEntityList.Open()
                        Rebar.GripsVisible = False
                        CadPanel.CurrentEntityList.Add(Rebar)
                        CadPanel.CurrentEntityList.Close()
                        EndTransaction(TransactorResultEnum.Successful, "rebar added.")
                    Else
                        EndTransaction(TransactorResultEnum.Failed, "failed. " & lReturnMsg)
                    End If
                End If
            Case ConsoleControlEnum.Escape : EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        If cmd = "U"c Then
            ' With one entered point the rebar holds only the start and tracking points, so undo
            ' drops the whole pending entity and returns to the first-point prompt.
            If lPointCount = 1 Then
                PendingEntity = Nothing : BasePoint = Nothing : TrackingPoint = Nothing
                SetConsolePrompt("Select or enter first point: ")
            Else
                ' Removes the tracking point, and the new last point becomes the tracking point.
                ' For example, A, B, C, tracking with a count of 3 becomes A, B, C with C tracking
                ' and a count of 2, keeping the one-extra-point rule.
                Dim lPoints As ReadOnlyList(Of Vector2d) = Me.Rebar.Points
                Rebar.RemovePoint(lPoints.Last)
                BasePoint = lPoints(1, True)
                TrackingPoint = lPoints(lPoints.Count - 1)
                Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            End If
            lPointCount -= 1
        End If
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        ' The first entry creates the rebar from the panel's current settings and adds the start
        ' point. The shared code below then appends the tracking point, and both come from the
        ' cursor's return location.
        If lPointCount = 0 Then
            PendingEntity = New eRebar(CadPanel.CurrentEntityList)
            Rebar.Open()
            Rebar.Size = Me.editor.cobSize.SelectedItem
            Rebar.Offset = Me.editor.cobOffset.SelectedEnumValue
            Rebar.Termination0 = Me.editor.cobTermination0.SelectedEnumValue
            Rebar.Termination1 = Me.editor.cobTermination1.SelectedEnumValue
            Rebar.IsStirrup = Me.editor.chkbIsStirrup.Checked
            CadPanel.Refresh()
            Rebar.GripsVisible = True
            BasePoint = CadPanel.CursorCP.ReturnLocation
            Rebar.AddPoint(BasePoint)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        Else
            ' Later entries fix the previous tracking point as the new base, and the code below
            ' appends a fresh tracking point.
            BasePoint = TrackingPoint
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If
        TrackingPoint = CadPanel.CursorCP.ReturnLocation
        Rebar.AddPoint(TrackingPoint)
        ' Example: after the first entry the count is 1 with two points; after the second it is 2
        ' with three points.
        lPointCount += 1

    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Rebar")
        lStatusMessage = "Draw rebar: "
    End Sub

    ''' <summary>
    ''' Edits made before the first point are ignored here; they still apply because
    ''' HandleEnteredData reads the panel when it creates the rebar.
    ''' </summary>
    Private Sub editor_SettingChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Rebar IsNot Nothing Then
            Select Case CType(CType(sender, Control).Tag, OptionsControl.SettingEnum)
                Case OptionsControl.SettingEnum.IsStirrup : Rebar.IsStirrup = Me.editor.chkbIsStirrup.Checked
                Case OptionsControl.SettingEnum.Offset : Rebar.Offset = Me.editor.cobOffset.SelectedEnumValue
                Case OptionsControl.SettingEnum.Size : Rebar.Size = Me.editor.cobSize.SelectedItem
                Case OptionsControl.SettingEnum.Termination0 : Rebar.Termination0 = Me.editor.cobTermination0.SelectedEnumValue
                Case OptionsControl.SettingEnum.Termination1 : Rebar.Termination1 = Me.editor.cobTermination1.SelectedEnumValue
            End Select
            ' A redraw is needed so the pending rebar shows the changed option at once.
            CadPanel.Refresh()
        End If
    End Sub

#Region "ICommand Members"

    Public ReadOnly Property Category() As Integer Implements TormeVex.ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements TormeVex.ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
    ''' </summary>
    Public Property Enabled() As Boolean Implements TormeVex.ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements TormeVex.ItCommand.Icon
        Get
            Return My.Resources.Icon_Rebar
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements TormeVex.ItCommand.TipText
        Get
            Return "Draw rebar."
        End Get
    End Property

#End Region


End Class
