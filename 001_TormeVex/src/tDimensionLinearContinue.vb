' Chains linear dimensions end to end. Each new dimension is a clone of the previous one, starts
' at that one's Point1 and takes its Span0 from that one's Span1, so the chain lines up. The chain
' starts from the first selected linear dimension. If none is selected, this transaction suspends
' itself while a nested tDimensionLinear draws one and reports back through
' CreateBaseDim_TransactionEnded. Each entered point commits the pending dimension through
' CommitPendingDim, and CreateNextDim starts the next one. Committed dimensions are kept in
' newDims, and LastDim falls back to baseDim while that list is empty. Enter or Escape ends the
' command. U takes back the last committed dimension.
Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary

Public Class tDimensionLinearContinue
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

#Region " Private Fields"

    ''' <summary>
    ''' The dimension the chain starts from: either selected or freshly drawn. It is cleared in
    ''' EndTransaction.
    ''' </summary>
    Private baseDim As eDimensionLinear
    ''' <summary>
    ''' Dimensions committed during this run, in order. Its last entry is what the next dimension is
    ''' cloned from.
    ''' </summary>
    Private newDims As New MainClassLibrary.List(Of eDimensionLinear)(New eDimensionLinear() {})
    Private mode As ModeEnum
    ''' <summary>
    ''' HandleEnteredData acts only in AddingPoints, so input during the base-dimension step does
    ''' nothing here.
    ''' </summary>
    Private Enum ModeEnum
        CreatingBaseDim
        AddingPoints = 2
    End Enum
    Private lCommands() As String = {"DimensionLinearContinue", "dc"}

#End Region 'Private Fields

#Region "Interface Implementation"

    Private lEnabled As Boolean = True
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
    Public Overridable ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property
    Public Overridable ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Overridable ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_DimensionLinearContinue
        End Get
    End Property
    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Continue linear dimension."
        End Get
    End Property

#End Region 'Interface Implementation

#Region " Public Nested Class Methods"

    ' PUBLIC NESTED CLASSES METHODS ================================================
    '   Public Functions and Properties.

#Region "Public Overridable Properties"

    Public Overridable ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim creates(0) As eEntity.cEntity
            creates(0) = CadPanel.GetEntityClass(GetType(eDimensionLinear.cDimensionLinear))
            Return creates
        End Get
    End Property

#End Region 'Public Overridable Properties

#Region "Public Overrides Functions"

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        With CadPanel
            Layer.ShowUnlockMakeCurrent(GetNewEntityLayer, True, True, False)
            ' After filtering with FilterDimEnt, an empty selection means a base dimension has to
            ' be drawn first. Otherwise the first selected entity becomes baseDim.
            .DeselectByFilterCurrentSelection(AddressOf FilterDimEnt, False)
            If .SelectedEntityCount = 0 Then
                mode = ModeEnum.CreatingBaseDim
                ' Suspended while the nested tDimensionLinear runs. Its end is routed to
                ' CreateBaseDim_TransactionEnded, which resumes this transaction.
                Suspend()
                Dim t As New tDimensionLinear(CadPanel)
                t.BeginTransaction(New TransactionArgs(Me, AddressOf CreateBaseDim_TransactionEnded, Nothing))
            Else
                baseDim = .SelectedEntities(0)
                ' Not suspended on this path, so the first-call branch of CreateNextDim, which
                ' never resumes, is the right one.
                CreateNextDim(True)
            End If
        End With
    End Sub

#End Region 'Public Overrides Functions

#End Region 'Public Nested Class Methods

#Region " Private Nested Class Methods"

    ' PRIVATE NESTED CLASS METHODS ==================================================

#Region "End Transaction"

    ''' <summary>
    ''' End transaction.
    ''' </summary>
    ''' <param name="result">Successful or failed.</param>
    ''' <param name="returnMessage">This message will be sent to the console when the transaction is terminated.</param>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' Unhooked so the cursor stops moving Point1 once the command ends.
        If Me.HasTrackingPoint Then
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If
        If result = TransactorResultEnum.Successful Then
            ' On success, the pending dimension's Point1 is copied into the cursor's previous
            ' point.
            Vector2d.Assign(PendingDim.Point1, CadPanel.CursorCP.PreviousPoint)
        End If
        ' Note that base transactor end transaction clears the pendingentity,
        ' so the newentity has to be assigned first!
        NewEntity = PendingEntity
        ' Clearing only empties the tracking list. Committed dimensions stay in the entity list,
        ' and the next run starts with no chain.
        newDims.Clear()
        baseDim = Nothing
        MyBase.EndTransaction(result, returnMessage)
    End Sub

#End Region 'End Transaction

#Region "Filter"

    Private Function FilterDimEnt(e As eEntity) As Boolean
        ' True for eDimensionLinear and any subclass of it.
        FilterDimEnt = GetType(eDimensionLinear).IsAssignableFrom(e.GetType)
    End Function

#End Region 'Filter

#Region "Handle Base Dimension Creation End Transaction"

    Private Sub CreateBaseDim_TransactionEnded(e As TransactionArgs)
        ' Resumed before anything else, so both EndTransaction and CreateNextDim run on an active
        ' transaction.
        Me.Resume(True, True)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed: " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim tdim As tDimensionLinear = e.Transactor
                ' Readable here because tDimensionLinear.EndTransaction sets NewEntity before its
                ' base clears the pending entity.
                baseDim = tdim.NewEntity
                CreateNextDim(True)
        End Select
    End Sub

#End Region 'Handle Base Dimension Creation End Transaction

#Region "Commit Pending Dimension"

    ''' <summary>
    ''' Commit pending dimension.
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Private Function CommitPendingDim() As Boolean
        ' Committing happens while the transaction is suspended. CreateNextDim resumes it
        ' after a successful commit; a failed commit resumes it here.
        Suspend()
        Dim errmsg As String = ""
        ' Close puts any error text into errmsg. IsValid then decides between adding and
        ' reporting.
        PendingEntity.Close(errmsg)
        If PendingEntity.IsValid Then
            CadPanel.CurrentEntityList.Open()
            PendingEntity.GripsVisible = False
            CadPanel.CurrentEntityList.Add(PendingEntity)
            CadPanel.CurrentEntityList.Close()
            ' Recording the dimension makes it the new LastDim, so the next clone starts from its
            ' Point1.
            newDims.Add(PendingDim, False)
            ' A singular form is used for one. After a third commit, for example, the text reads
            ' "(3) dimensions added so far...".
            If newDims.Count = 1 Then
                AppendStatusMessage("(1) dimension added so far...")
            Else
                AppendStatusMessage("(" & newDims.Count.ToString & ") dimensions added so far...")
            End If
            Return True
        Else
            AppendStatusMessage("that one failed: " & errmsg)
            ' After a failed commit HandleEnteredData skips CreateNextDim. The same pending
            ' dimension therefore stays in place for the next point.
            Me.Resume(False, False)
            Return False
        End If
    End Function

#End Region 'Commit Pending Dimension

#Region "Create Next Dim"

    Private Sub CreateNextDim(isFirst As Boolean)
        Dim lastDimension As eDimensionLinear = LastDim()
        ' For example, a last dimension from (0,0) to (50,0) yields a clone whose Point0 is (50,0)
        ' and whose Point1 sits at the cursor.
        PendingEntity = lastDimension.Clone()
        PendingEntity.Open()
        PendingEntity.GripsVisible = True
        ' Give whatever initial values to the entity.
        Vector2d.Assign(lastDimension.Point1, PendingDim.Point0)
        Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, PendingDim.Point1)
        Vector2d.Assign(lastDimension.Span1, PendingDim.Span0)
        BasePoint = PendingDim.Point0
        ' Only the first call sets the mode and hooks a tracking point. TrackingPoint_Validated
        ' reads PendingDim when each event fires, so that one handler also moves every later
        ' clone.
        If isFirst Then
            mode = ModeEnum.AddingPoints
            TrackingPoint = CadPanel.CursorCP.ReturnLocation()
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            SetConsolePrompt("Select next point: ")
        Else
            ' Ends the suspension that CommitPendingDim started before this call.
            Me.Resume(False, False)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If
    End Sub

#End Region 'Create Next Dim

#Region "Get New Entity"

    ''' <summary>
    ''' Get a new entity.
    ''' </summary>
    ''' <returns>The new entity.</returns>
    Protected Overridable Function GetNewEntity() As eEntity
        ' A fresh dimension on the current entity list. The chain itself is built from clones in
        ' CreateNextDim.
        Return New eDimensionLinear(CadPanel.CurrentEntityList)
    End Function

#End Region 'Get New Entity

#Region "Get New Entity's Layer"

    ''' <returns>The layer to place the new entity on.</returns>
    Protected Overridable Function GetNewEntityLayer() As Layer
        Return CadPanel.LayerDictionary.DimensionsLayer
    End Function

#End Region 'Get New Entity's Layer

#Region "Handle Control Command"

    Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
        Select Case e.Control
            ' Both Escape and Enter finish as successful, reporting only committed dimensions. For
            ' example, none committed gives "(0) dimensions added.".
            Case ConsoleControlEnum.Escape, ConsoleControlEnum.Enter
                Dim s As String
                If newDims.Count = 1 Then
                    s = "(1) dimension added."
                Else
                    s = "(" & newDims.Count.ToString & ") dimensions added."
                End If
                EndTransaction(TransactorResultEnum.Successful, s)
        End Select
    End Sub

#End Region 'Handle Control Command

#Region "Handle Character Command"

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' Requiring at least one committed dimension means undo can never take away baseDim.
            If cmd <> "U"c OrElse newDims.Count <= 0 OrElse mode <> ModeEnum.AddingPoints Then
                Return False
            End If
            Return True
        End Get
    End Property

    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            ' Under that guard, LastDim here is the newest entry of newDims. It is removed from
            ' the list and from the entity list, reopened, and made pending in place of the
            ' current clone.
            Dim ld = LastDim()
            newDims.Remove(ld)
            CadPanel.CurrentEntityList.Open()
            CadPanel.CurrentEntityList.Remove(ld)
            CadPanel.CurrentEntityList.Close()
            ld.Open()
            ' The tracking handler now writes this reopened dimension's Point1, so its end follows
            ' the cursor again.
            PendingEntity = ld
            If newDims.Count = 1 Then
                AppendStatusMessage("(1) dimension added so far...")
            Else
                AppendStatusMessage("(" & newDims.Count.ToString & ") dimensions added so far...")
            End If
            ' Once nothing committed is left, the prompt drops the undo hint, matching the guard.
            If newDims.Count = 0 Then
                SetConsolePrompt("Select next point: ")
            Else
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            End If
        End If
    End Sub

#End Region 'Handle Character Command

#Region "Handle Entered Data"

    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.AddingPoints
                ' CreateNextDim runs only after a successful commit. A failed commit leaves the
                ' pending dimension for another try.
                If CommitPendingDim() Then
                    CreateNextDim(False)
                End If
        End Select
    End Sub

#End Region 'Handle Entered Data

#End Region 'Private Nested Class Methods

#Region "Constructors"

    ' CONSTRUCTORS ==============================================================
    ''' <summary>
    ''' Create new instance.
    ''' </summary>
    Protected Sub New(cp As CadPanel, name As String)
        ' Lets a subclass give its own command name.
        MyBase.New(cp, name)
    End Sub
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "DimensionLinearContinue")
        lStatusMessage = "Continue dimension: "
    End Sub

#End Region 'Constructors

#Region " Private Event Handlers"

    ' PRIVATE EVENT HANDLERS ========================================================
#Region "Tracking Point Event Handlers"

    ''' <summary>
    ''' Handle tracking point updated event from point such as when cursor moved.
    ''' </summary>
    ''' <param name="sender">The cursor point.</param>
    ''' <param name="e">Event data.</param>
    Private Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
        ' Moves Point1 of whichever dimension is pending at that moment.
        Vector2d.Assign(TrackingPoint, PendingDim.Point1)
    End Sub

#End Region 'Tracking Point Event Handlers

#End Region 'Private Event Handlers

#Region " Private Methods "

    ' PRIVATE METHODS ===============================================================
    Private ReadOnly Property LastDim() As eDimensionLinear
        Get
            With newDims
                If .Count = 0 Then
                    ' With nothing committed yet, the chain continues from baseDim.
                    Return baseDim
                Else
                    Return .Last
                End If
            End With
        End Get
    End Property
    Private ReadOnly Property PendingDim As eDimensionLinear
        Get
            ' PendingEntity read as an eDimensionLinear, used wherever dimension points are set.
            Return PendingEntity
        End Get
    End Property

#End Region 'Private Methods

End Class
