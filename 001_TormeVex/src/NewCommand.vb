' Three interactive drawing commands hosted on a CadPanel: a two-click curly bracket, a
' three-click ellipse with U to step back, and a hatch built from picked boundary shapes. Each
' command starts in BeginTransaction, which ends as failed at once on a locked current layer and
' calls Layer.ShowUnlockMakeCurrent for an off or frozen one. After that, a private mode field
' moves forward on each entered point or each finished child transaction. The point commands build
' a pending entity that is opened when created, then closed and checked on the last point, and
' added to the current entity list between Open and Close. The hatch command chains a keyword
' prompt, one or two selector passes and a Yes/No prompt, suspending itself before each child
' transaction and resuming in its callback; EndTransaction resets per-run state so the same object
' can be started again.
Imports System.Drawing.Bitmap
Imports System.Math
Imports MainClassLibrary

Public Class tCurlyBracket
    Inherits tTransactorConstrained
    Implements ItCreator
    Implements ItCommand

    ''' <summary>
    ''' Step of the two-point input. EndTransaction puts it back to FirstPoint, so a finished or
    ''' failed run starts over on the next BeginTransaction.
    ''' </summary>
    Private mode As ModeEnum = ModeEnum.FirstPoint

    ''' <summary>
    ''' Publishes the pending bracket as NewEntity whatever the result, and resets the mode before
    ''' the base class ends the transaction.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        NewEntity = PendingEntity
        mode = ModeEnum.FirstPoint
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' The base call comes first, so the EndTransaction for a locked layer ends a transaction that
    ''' has already begun.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
            End If
            MyBase.SetConsolePrompt("Select or enter first point: ")
        End If
    End Sub

    ''' <summary>
    ''' Typed view of PendingEntity. It is Nothing until the first point has created an
    ''' eCurlyBracket.
    ''' </summary>
    Private Shadows ReadOnly Property CurlyBracket() As eCurlyBracket
        Get
            Return DirectCast(PendingEntity, eCurlyBracket)
        End Get
    End Property

    Private Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum

    ''' <summary>
    ''' Called once per entered point. The first point creates and opens the bracket. The second
    ''' point closes it, checks IsValid and adds it to the current entity list.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint
                PendingEntity = New eCurlyBracket(CadPanel.CurrentEntityList)
                CurlyBracket.Open()
                CurlyBracket.GripsVisible = True
                ' Both ends start on the first pick, so the bracket has zero length until the
                ' second point. Point0 becomes the base point and Point1 the tracking point for
                ' the second pick.
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, CurlyBracket.Point0)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, CurlyBracket.Point1)
                MyBase.BasePoint = CurlyBracket.Point0
                MyBase.TrackingPoint = CurlyBracket.Point1
                mode = ModeEnum.SecondPoint
                MyBase.SetConsolePrompt("Select or enter next point: ")

            Case ModeEnum.SecondPoint
                Dim errorMsg As String = ""
                ' The transactor is suspended before the bracket is closed and committed.
                ' EndTransaction follows on both branches.
                MyBase.Suspend()
                ' Close fills errorMsg when it fails. IsValid is then checked on its own, and
                ' errorMsg goes into the failure message.
                CurlyBracket.Close(errorMsg)
                If CurlyBracket.IsValid Then
                    ' The bracket is added between Open and Close of the entity list. Grips are
                    ' hidden first, so the stored bracket shows none.
                    CadPanel.CurrentEntityList.Open()
                    CurlyBracket.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(CurlyBracket)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "curly bracket added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & errorMsg)
                End If
        End Select
    End Sub

#Region "Interface implementations"
    Public Sub New(ByVal cp As CadPanel)
        ' Registers the command with the panel under the name CurlyBracket.
        MyBase.New(cp, "CurlyBracket")
        MyBase.lStatusMessage = "Draw curly bracket: "
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    ''' <summary>
    ''' One-element array holding the registered class of the entity this command creates.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eCurlyBracket.cCurlyBracket))}
        End Get
    End Property

    ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Typed command names: the full name and a short alias.
    ''' </summary>
    Private lCommands() As String = {"CurlyBracket", "cb"}

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    ''' <summary>
    ''' Every assignment raises EnabledChanged, even when the value stays the same.
    ''' </summary>
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_CurlyBracket
        End Get
    End Property

    ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw curly bracket."
        End Get
    End Property
#End Region

End Class

Public Class tEllipse
    Inherits tTransactorConstrained
    Implements ItCreator
    Implements ItCommand


    ''' <summary>
    ''' Step of the three-point input. EndTransaction resets it to FirstPoint, and U moves it back
    ''' one step.
    ''' </summary>
    Private mode As ModeEnum = ModeEnum.FirstPoint

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        NewEntity = PendingEntity
        mode = ModeEnum.FirstPoint
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
            End If
            MyBase.SetConsolePrompt("Select or enter center point: ")
        End If
    End Sub

    Private Shadows ReadOnly Property Ellipse() As eEllipse
        Get
            Return DirectCast(PendingEntity, eEllipse)
        End Get
    End Property

    Private Enum ModeEnum
        FirstPoint
        SecondPoint
        ThirdPoint
    End Enum

    ''' <summary>
    ''' First point: the pick is only remembered as base and tracking point, and no entity exists
    ''' yet. Second point: the ellipse is created from the two axis ends. Third point: the ellipse
    ''' is closed, checked and added.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()

        Select Case mode
            Case ModeEnum.FirstPoint
                ' The first pick is held only as BasePoint. The second step reads it back to find
                ' the center.
                MyBase.BasePoint = CadPanel.CursorCP.ReturnLocation
                MyBase.TrackingPoint = CadPanel.CursorCP.ReturnLocation
                mode = ModeEnum.SecondPoint
                MyBase.SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.SecondPoint
                ' After U at the third point the ellipse is kept, and Grip0 has followed the
                ' cursor to the re-picked axis end; only the third point is asked again.
                If PendingEntity IsNot Nothing Then
                    MyBase.TrackingPoint = Ellipse.Grip1
                    mode = ModeEnum.ThirdPoint
                    MyBase.SetConsolePrompt("Select or enter next point or enter U to undo: ")
                    Exit Sub
                End If
                PendingEntity = New eEllipse(CadPanel.CurrentEntityList)
                Ellipse.Open()
                Ellipse.GripsVisible = True
                ' The center is the midpoint of the first and second picks. Example: picks (0,0)
                ' and (10,0) give center (5,0) and v = (5,0).
                Vector2d.Assign(Vector2d.InterpolatedPoint(MyBase.BasePoint, CadPanel.CursorCP.ReturnLocation, 0.5), Ellipse.Center)
                Dim v As Vector2d = CadPanel.CursorCP.ReturnLocation - Ellipse.Center
                ' v is turned a quarter turn, so it runs across the first axis. In the example it
                ' stays 5 long but is now perpendicular to the x axis.
                Vector2d.Rotate90(v, False)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Ellipse.Grip0)
                ' Grip1 starts a quarter of v from the center, so the second half-axis begins at a
                ' quarter of the first. In the example Grip1 lies 1.25 from (5,0), across the
                ' first axis.
                Vector2d.Assign(Ellipse.Center + 0.25 * v, Ellipse.Grip1)
                ' From here the center is the base point, and Grip1 tracks the third pick.
                MyBase.BasePoint = Ellipse.Center
                MyBase.TrackingPoint = Ellipse.Grip1
                mode = ModeEnum.ThirdPoint
                MyBase.SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.ThirdPoint
                Dim errorMsg As String = ""
                ' As with the bracket, a failed Close or an invalid ellipse ends the run with the
                ' Close message, and the ellipse is not added.
                MyBase.Suspend()
                Ellipse.Close(errorMsg)
                If Ellipse.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    Ellipse.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Ellipse)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "ellipse added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & errorMsg)
                End If
        End Select
    End Sub

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' U is claimed while waiting for the second or third point. At the second point no
            ' entity exists yet, so undo just drops the first point.
            Return (mode = ModeEnum.SecondPoint OrElse mode = ModeEnum.ThirdPoint) AndAlso cmd = "U"c
        End Get
    End Property

    ''' <summary>
    ''' Steps back one mode. From SecondPoint everything is cleared, including an ellipse kept by an
    ''' earlier undo, and the command waits for a new first point. From ThirdPoint the ellipse is
    ''' kept and Grip0 becomes the tracking point, so the axis end can be picked again.
    ''' </summary>
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        If cmd = "U"c Then
            If mode = ModeEnum.SecondPoint Then
                mode = ModeEnum.FirstPoint
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                SetConsolePrompt("Select or enter center point: ")
            ElseIf mode = ModeEnum.ThirdPoint Then
                mode = ModeEnum.SecondPoint
                BasePoint = Ellipse.Center
                TrackingPoint = Ellipse.Grip0
                SetConsolePrompt("Select or enter next point: ")
            End If
        End If
    End Sub

#Region "Interface implementations"
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Ellipse")
        MyBase.lStatusMessage = "Draw ellipse: "
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eEllipse.cEllipse))}
        End Get
    End Property

    ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Private lCommands() As String = {"Ellipse", "el"}

    ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Ellipse
        End Get
    End Property

    ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw ellipse."
        End Get
    End Property
#End Region

End Class

Public Class tHatchByBoundary
    Inherits tTransactor
    Implements ItCreator
    Implements ItCommand
    Implements ItEditor

    ''' <summary>
    ''' Keyword prompt created once in the constructor and reused on every run. It accepts either a
    ''' pattern keyword or a single picked entity that passes FilterHatchSource.
    ''' </summary>
    Private getHatchPtrn As tGetKeyWord
    ''' <summary>
    ''' Pattern chosen in GetHatchPtrn_TransactionEnded. It is applied to the hatch just before the
    ''' hatch is closed.
    ''' </summary>
    Private hatchPattern As HatchPatternEnum
    Private lNewEntity As eHatch
    ''' <summary>
    ''' Every entity taken as a fill or hole boundary. FilterShapes uses it to stop a shape being
    ''' picked twice, DrawTemp highlights it, and KeyWord_Transaction_Ended either removes it or
    ''' sends the hatch behind it. EndTransaction empties it.
    ''' </summary>
    Private selectedBoundaries As New List(Of eEntity)()
    ''' <summary>
    ''' Tells Selector_TransactionEnded whether the finished selection is the fill set or the hole
    ''' set.
    ''' </summary>
    Private selectionMode As SelectionModeEnum

    Private Enum SelectionModeEnum
        None
        Fill
        Hole
    End Enum

    ''' <summary>
    ''' Selector filter. It accepts entities that implement IeShape, are not hatches and are not
    ''' already boundaries, and returns that Boolean boxed as Object.
    ''' </summary>
    Private Function FilterShapes(ByVal e As eEntity) As Object
        Return GetType(IeShape).IsAssignableFrom(e.GetType()) AndAlso Not GetType(eHatch).IsAssignableFrom(e.GetType()) AndAlso
            Not selectedBoundaries.Contains(e)
    End Function

    ''' <summary>
    ''' Last step, after the Yes/No prompt. Yes removes the boundaries before the hatch is added. No
    ''' keeps them and, once the list is closed, moves the hatch behind them. Any prompt result
    ''' other than success ends the run as failed, with the prompt's message.
    ''' </summary>
    Private Sub KeyWord_Transaction_Ended(ByVal e As TransactionArgs)
        If e.Result = TransactorResultEnum.Successful Then
            Dim el As EntityList = CadPanel.CurrentEntityList
            Dim gkw As tGetKeyWord = DirectCast(e.Transactor, tGetKeyWord)
            el.Open()
            If gkw.ReturnValue = Windows.Forms.DialogResult.Yes Then
                el.RemoveRange(selectedBoundaries)
            End If
            el.Add(NewEntity)
            el.Close()
            If gkw.ReturnValue = Windows.Forms.DialogResult.No Then
                EntityList.SendBehind(el, New eEntity() {NewEntity}, selectedBoundaries)
            End If
            EndTransaction(TransactorResultEnum.Successful, "hatch added.")
        Else
            EndTransaction(TransactorResultEnum.Failed, "failed; " + e.ReturnMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs after each selector pass, and once directly with Nothing when shapes were already
    ''' selected; the argument is never read. In Fill mode an empty selection cancels; otherwise the
    ''' hatch is created and opened, the fill shapes are added and a hole pass starts. In Hole mode
    ''' holes are optional; the hatch gets its pattern and is closed, and on success the boundary
    ''' prompt follows.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        If CadPanel.SelectedEntityCount = 0 AndAlso selectionMode = SelectionModeEnum.Fill Then
            Me.Resume(False, False)
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        ElseIf selectionMode = SelectionModeEnum.Fill Then
            Me.Resume(False, False)
            NewEntity = New eHatch(CadPanel.CurrentEntityList)
            ' Fill shapes join selectedBoundaries, so FilterShapes rejects them in the hole pass.
            selectedBoundaries.AddRange(CadPanel.SelectedEntities)
            NewEntity.Open()
            NewEntity.AddFillRange(CadPanel.SelectedEntities)
            CadPanel.DeselectEntities(True)
            selectionMode = SelectionModeEnum.Hole
            SetConsolePrompt("Shapes to exclude: ")
            With CadPanel.Selector
                .EntityFilter = AddressOf FilterShapes
                ' Suspended before the selector starts. The Resume at the top of this same handler
                ' matches it when the pass ends.
                Suspend()
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing, True))
            End With
        Else
            Me.Resume(False, False)
            If CadPanel.SelectedEntityCount > 0 Then
                selectedBoundaries.AddRange(CadPanel.SelectedEntities)
                NewEntity.AddHoleRange(CadPanel.SelectedEntities)
                CadPanel.DeselectEntities(True)
            End If
            Dim errorMessage As String = ""
            NewEntity.HatchPattern = hatchPattern
            ' Close reports failure through its return value and errorMessage. On failure nothing
            ' is added, and the run ends as failed with that message.
            If NewEntity.Close(errorMessage) Then
                SetConsolePrompt("Delete boundaries?")
                Dim kw As New tGetKeyWord(CadPanel)
                ' The question is already shown by SetConsolePrompt above, so the keyword
                ' transactor gets an empty prompt of its own.
                kw.ConsolePrompt = ""
                kw.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
                Suspend()
                kw.BeginTransaction(New TransactionArgs(Me, AddressOf KeyWord_Transaction_Ended, Nothing, True))
            Else
                EndTransaction(TransactorResultEnum.Failed, "invalid. " & errorMessage & " Transaction failed.")
            End If
        End If
    End Sub

#Region "Interface implementations"
    ''' <summary>
    ''' Constructor for subclasses that register under another class name. Otherwise it sets up the
    ''' same pattern prompt as the default constructor.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel, ByVal className As String)
        MyBase.New(cp, className)
        MyBase.lStatusMessage = "Create hatch: "
        getHatchPtrn = New tGetKeyWord(cp)
        getHatchPtrn.ConsolePrompt = "Select hatch pattern or pick entity with hatch pattern: "
        getHatchPtrn.ProcessSelection = True
        getHatchPtrn.SelectSingle = True
        ' Entity picks for the pattern are limited to one, and tHatchPattern.FilterHatchSource
        ' must accept it.
        getHatchPtrn.SelectionFilter = AddressOf tHatchPattern.FilterHatchSource
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Hatch")
        MyBase.lStatusMessage = "Create hatch: "
        getHatchPtrn = New tGetKeyWord(cp)
        getHatchPtrn.ConsolePrompt = "Select hatch pattern or pick entity with hatch pattern: "
        getHatchPtrn.ProcessSelection = True
        getHatchPtrn.SelectSingle = True
        getHatchPtrn.SelectionFilter = AddressOf tHatchPattern.FilterHatchSource
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eHatch.cHatch))}
        End Get
    End Property

    ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Commands, Icon and TipText are Overridable and lCommands is Protected, so a subclass can
    ''' change how it is presented while reusing the same flow.
    ''' </summary>
    Public Overridable ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Protected lCommands() As String = {"HatchByBoundary", "hb"}

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Overridable ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Hatch
        End Get
    End Property

    Public Overridable ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw Hatch"
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
            End If
            ' Starts the chain: the hatch command is suspended while getHatchPtrn runs, and
            ' GetHatchPtrn_TransactionEnded resumes it. The keyword list is rebuilt from the panel
            ' on every run.
            MyBase.Suspend()
            getHatchPtrn.SetKeyWords(tGetKeyWord.GetHatchKeyWordArgs(CadPanel))
            getHatchPtrn.BeginTransaction(New TransactionArgs(Me, AddressOf GetHatchPtrn_TransactionEnded, Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Turns the keyword result into hatchPattern. A HatchPatternEnum is used directly; a List(Of
    ''' eEntity) means an entity was picked, and its pattern is read through IeHatch from the first
    ''' item. The fill shapes then come from the current selection, or from a new selector pass if
    ''' none is left.
    ''' </summary>
    Private Sub GetHatchPtrn_TransactionEnded(ByVal a As TransactionArgs)
        Me.Resume(False, False)
        Select Case a.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; no pattern selected.")
            Case TransactorResultEnum.Successful
                Dim retType As Type = getHatchPtrn.ReturnValue.GetType
                If retType Is GetType(HatchPatternEnum) Then
                    hatchPattern = CType(getHatchPtrn.ReturnValue, HatchPatternEnum)
                ElseIf retType Is GetType(List(Of eEntity)) Then
                    Dim elist As List(Of eEntity) = DirectCast(getHatchPtrn.ReturnValue, List(Of eEntity))
                    hatchPattern = DirectCast(elist(0), IeHatch).HatchPattern
                Else
                    EndTransaction(TransactorResultEnum.Failed, "no hatch pattern selected.")
                    Exit Sub
                End If
                ' The current selection is filtered with FilterShapes. Whatever stays selected is
                ' used as the fill set without a selector pass.
                CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterShapes, False)
                MyBase.Suspend()
                If CadPanel.SelectedEntityCount = 0 Then
                    selectionMode = SelectionModeEnum.Fill
                    With CadPanel.Selector
                        MyBase.SetConsolePrompt("Shapes to fill: ")
                        .EntityFilter = AddressOf FilterShapes
                        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
                    End With
                Else
                    selectionMode = SelectionModeEnum.Fill
                    ' Reuses the Fill-mode branch with the existing selection.
                    ' Selector_TransactionEnded never reads its argument, so Nothing is passed.
                    Selector_TransactionEnded(Nothing)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns Nothing, which as a Boolean is False.
    ''' </summary>
    Public Function EditorProcessKeyDown(m As System.Windows.Forms.Message) As Boolean Implements ItEditor.EditorProcessKeyDown
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Hatch under construction. It is set in the fill step and added to the entity list in
    ''' KeyWord_Transaction_Ended, and only this class and its subclasses may set it.
    ''' </summary>
    Public Property NewEntity() As eHatch
        Get
            Return lNewEntity
        End Get
        Protected Set(ByVal value As eHatch)
            lNewEntity = value
        End Set
    End Property

    ''' <summary>
    ''' On every ending, clears the selector's entity filter and the boundary list. Later selector
    ''' use is then not limited by FilterShapes, and the next run starts with no boundaries.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        CadPanel.Selector.EntityFilter = Nothing
        selectedBoundaries.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' While the command runs, the chosen boundaries are drawn highlighted as a temporary
    ''' selection, before the base class's temporary drawing.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        eEntity.Draw(selectedBoundaries, New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
        MyBase.DrawTemp(g)
    End Sub

End Class
