' Base for interactive CAD commands that run as transactions on a CadPanel. BeginTransaction
' stores the TransactionArgs, marks the transactor pending, subscribes to the panel's flush event
' and calls Resume, which sets the cursor, status text, console prompt and console handlers;
' Suspend removes those handlers again. EndTransaction undoes this, writes the result and message
' into the args and invokes their Callback. An Owner taken from the args chains transactors: its
' prompt and status text are put in front of this transactor's own. When the args allow it,
' character commands and temporary drawing go to the owner first.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MainClassLibrary

Public MustInherit Class tTransactor : Implements ItTransactor

  ''' <summary>
  ''' Orders commands by Name with String.CompareTo, which is culture-sensitive; a Nothing Name on x
  ''' raises NullReferenceException.
  ''' </summary>
  Public Class TransactorNameComparer : Implements IComparer(Of ItCommand)
    Public Function Compare(ByVal x As ItCommand, ByVal y As ItCommand) As Integer _
      Implements IComparer(Of ItCommand).Compare
      Return x.Name.CompareTo(y.Name)
    End Function
  End Class

  Private lCadPanel As CadPanel
  ''' <summary>
  ''' Active spans Resume to Suspend and pending spans BeginTransaction to EndTransaction, so a
  ''' pending transactor can be suspended and later resumed.
  ''' </summary>
  Private lIsActive As Boolean
  Private lIsPending As Boolean
  Private lName As String
  ''' <summary>
  ''' Assigned only in BeginTransaction; Owner, CallOwnerDrawTemp, CallOwnerHandleCommand and
  ''' EndTransaction all read it, so they depend on a transaction having begun.
  ''' </summary>
  Private lTransactionArgs As TransactionArgs
  ''' <summary>
  ''' One shared instance serves every caller, which works because the comparer holds no state.
  ''' </summary>
  Private Shared lComparerByName As New TransactorNameComparer

  ''' <summary>
  ''' Only this transactor's own part of the prompt; SetConsolePrompt puts the owner's prompt in
  ''' front of it when showing it.
  ''' </summary>
  Protected lConsolePrompt As String = ""
  Protected lMonitorSelected As Boolean
  Protected lStatusMessage As String = ""

  Public Sub New(ByVal cp As CadPanel, ByVal name As String)
    lCadPanel = cp
    lName = name
  End Sub

  Public ReadOnly Property CadPanel As CadPanel Implements ItTransactor.CadPanel
    Get
      Return lCadPanel
    End Get
  End Property

  Public Overridable Property ConsolePrompt As String
    Get
      Return lConsolePrompt
    End Get
    Set(ByVal value As String)
      lConsolePrompt = value
    End Set
  End Property

  Public Property StatusMessage As String
    Get
      Return lStatusMessage
    End Get
    Set(value As String)
      lStatusMessage = value
    End Set
  End Property

  Public Overridable ReadOnly Property SuppressGuidelines As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overridable ReadOnly Property SuppressUndoMark As Boolean Implements ItTransactor.SuppressUndoMark
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Calling this again while pending throws, so a transactor can be reused only after
  ''' EndTransaction clears the flag.
  ''' </summary>
  Public Overridable Sub BeginTransaction(ByVal e As TransactionArgs)

    If lIsPending Then
      Throw New Exception(
        "Attempt to run 'BeginTransaction' method for pending transactor not valid.")
    End If

    ' Paired with EnableEditors in EndTransaction, and both test DisableEditors, so an override
    ' must return the same value for the whole transaction.
    If DisableEditors Then CadPanel.DisableEditors()

    ' Lets a panel-wide flush cancel this transaction; EndTransaction removes the handler again.
    AddHandler lCadPanel.FlushAllTransactors, AddressOf CadPanel_FlushAllTransactors
    lTransactionArgs = e
    e.Transactor = Me
    lIsPending = True
    ' Resume(True, True) rebuilds the status text and prompt and subscribes the input handlers
    ' before the panel is refreshed.
    [Resume](True, True)
    lCadPanel.Refresh()
  End Sub

  Protected Overridable Sub CadPanelConsole_CommandIssued(ByVal sender As System.Object, ByVal e As ConsoleEventArgs)
    HandleControlCommand(e)
  End Sub

  Protected Overridable Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
    ' A message already claimed by another handler is left alone.
    If e.Handled Then Exit Sub
    Select Case CType(e.Message.Msg, WM_MessageEnum)
      Case WM_MessageEnum.KeyDown
        ' For WM_KEYDOWN, WParam is the virtual-key code. Its enum name reaches HandlesCharCommand
        ' as a Char holding the first character only, so Keys.A gives 'A'. Only keys whose name is
        ' a single character are passed on.
        Dim k As Keys = CType(CInt(e.Message.WParam), Keys), cmd As String = k.ToString
        If cmd.Length = 1 AndAlso HandlesCharCommand(cmd) Then
          ' Handled and IgnoreNextChar are both set before the command runs, and the panel is
          ' refreshed afterwards.
          e.Handled = True
          e.IgnoreNextChar = True
          HandleCharCommand(cmd)
          lCadPanel.Refresh()
        End If
    End Select
  End Sub

  ''' <summary>
  ''' A flush ends the transaction as canceled, the same way CancelTransaction does.
  ''' </summary>
  Protected Overridable Sub CadPanel_FlushAllTransactors(sender As Object, e As EventArgs)
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
  End Sub

  Public Sub CancelTransaction()
    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
  End Sub

  Public ReadOnly Property CallOwnerDrawTemp As Boolean
    Get
      Return lTransactionArgs.CallOwnerDrawTemp
    End Get
  End Property

  Public ReadOnly Property CallOwnerHandleCommand As Boolean
    Get
      Return lTransactionArgs.CallOwnerHandleCommand
    End Get
  End Property

  Public Shared ReadOnly Property ComparerByName As TransactorNameComparer
    Get
      Return lComparerByName
    End Get
  End Property

  ''' <summary>
  ''' Asks the owner first, but only when the args set CallOwnerHandleCommand; the owner's own check
  ''' recurses up its chain in the same way. If there is no owner, or it declines,
  ''' HandlesCharCommandInternal gives the answer.
  ''' </summary>
  Protected Friend ReadOnly Property HandlesCharCommand(cmd As Char) As Boolean
    Get
      Dim impl As tTransactor = Owner
      If impl IsNot Nothing AndAlso CallOwnerHandleCommand AndAlso
        impl.HandlesCharCommand(cmd) Then
        Return True
      End If
      Return HandlesCharCommandInternal(cmd)
    End Get
  End Property

  ''' <summary>
  ''' Hook for subclasses; the base class claims no character command.
  ''' </summary>
  Protected Friend Overridable ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
    Get
      Return False
    End Get
  End Property

  Protected Overridable ReadOnly Property DisableEditors As Boolean
    Get
      Return True
    End Get
  End Property

  Protected Friend Overridable Sub DrawTemp(ByVal g As Graphics)
    ' The owner's temporary graphics are drawn only when the args request it;
    ' tTransactorConstrained calls this before drawing its pending entity on top.
    If Owner IsNot Nothing AndAlso CallOwnerDrawTemp Then Owner.DrawTemp(g)
  End Sub

  Protected Overridable Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

    ' A call when not pending throws under a debugger and otherwise writes a dump message and
    ' returns. While the panel is flushing all transactors, the call proceeds even when not
    ' pending.
    If lIsPending = False AndAlso CadPanel.IsFlushingAllTransactors = False Then
        If Debugger.IsAttached Then
          Throw New Exception(
          "Attempt to run 'EndTransaction' method for transactor that is not pending is not valid.") 
        End If

      MainClassLibrary.IO1.TryWriteDumpMsg("EndTransaction error",
        "redundant call to EndTransaction method. " & vbLf &
          "Transactor: " & Name & vbLf &
          "Stack trace: " & vbLf &
          Environment.StackTrace)

      Exit Sub
    End If

    ' Unhooks the flush handler added in BeginTransaction, so a later flush no longer reaches this
    ' transactor.
    RemoveHandler lCadPanel.FlushAllTransactors, AddressOf CadPanel_FlushAllTransactors

    lTransactionArgs.Result = result
    lTransactionArgs.ReturnMessage = returnMessage

    ' Input handlers are unhooked first; the prompt then goes back to the owner's, or is cleared
    ' when there is none.
    Suspend()

    If Owner Is Nothing Then
      lCadPanel.ConsolePrompt = ""
    Else
      lCadPanel.ConsolePrompt = Owner.ConsolePrompt
    End If

    ' Pending is cleared before the callback runs, so the callback can call BeginTransaction on
    ' this transactor again without it throwing.
    lIsPending = False
    If lTransactionArgs.Callback IsNot Nothing Then
      lTransactionArgs.Callback.Invoke(lTransactionArgs)
    End If

    ' Editors come back only after the callback has returned.
    If DisableEditors Then lCadPanel.EnableEditors()

  End Sub

  ''' <summary>
  ''' The owner handles the character if the args allow it and it accepts it, and that call walks
  ''' further up the owner's own chain. Otherwise HandleCharCommandInternal runs only if
  ''' HandlesCharCommand agrees. Because the owner route has already failed, that check comes down
  ''' to HandlesCharCommandInternal.
  ''' </summary>
  Protected Friend Sub HandleCharCommand(ByVal cmd As Char)
    Dim impl As tTransactor = Owner
    If impl IsNot Nothing AndAlso CallOwnerHandleCommand AndAlso
      impl.HandlesCharCommand(cmd) Then
      impl.HandleCharCommand(cmd)
    ElseIf HandlesCharCommand(cmd) Then
      HandleCharCommandInternal(cmd)
    End If
  End Sub

  Protected Friend Overridable Sub HandleCharCommandInternal(cmd As Char)
  End Sub

  ''' <summary>
  ''' In the base class, Enter and Escape both end the transaction as canceled, and other control
  ''' keys are ignored.
  ''' </summary>
  Protected Friend Overridable Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      Case ConsoleControlEnum.Escape
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
    End Select
  End Sub

  Public ReadOnly Property IsActive As Boolean Implements ItTransactor.IsActive
    Get
      Return lIsActive
    End Get
  End Property

  Public ReadOnly Property IsPending As Boolean Implements ItTransactor.IsPending
    Get
      Return lIsPending
    End Get
  End Property

  Public Property MonitorSelected As Boolean
    Get
      Return lMonitorSelected
    End Get
    Set(ByVal value As Boolean)
      lMonitorSelected = value
    End Set
  End Property

  Public ReadOnly Property Name As String Implements ItTransactor.Name
    Get
      Return lName
    End Get
  End Property

  ''' <summary>
  ''' Rebuilds the panel status from the owner chain's messages, plus a selection count when
  ''' MonitorSelected is set. For 3 entities and 1 grip it appends "(3 entities, 1 grip selected) ",
  ''' and for 0 entities and 2 grips it appends "(2 grips selected) ". With nothing selected,
  ''' nothing is added.
  ''' </summary>
  Protected Friend Overridable Sub ResetStatus()
    Dim selectionCount As Integer = lCadPanel.SelectedEntityCount,
      gripPointCount As Integer = lCadPanel.SelectedGrips.Count,
      msg As String = StatusMessageRecursive

    If lMonitorSelected Then
      If selectionCount > 0 OrElse gripPointCount > 0 Then
        msg &= "("
        If selectionCount > 0 Then
          msg &= selectionCount.ToString
          msg &= If(selectionCount = 1, " entity", " entities")
          If gripPointCount > 0 Then msg &= ", "
        End If
        If gripPointCount > 0 Then
          msg &= gripPointCount.ToString
          msg &= If(gripPointCount = 1, " grip", " grips")
        End If
        msg &= " selected) "
      End If
    End If
    lCadPanel.StatusMessage = msg
  End Sub

  ''' <summary>
  ''' Concatenates messages from the outermost owner down to this one: an owner message "Move: " and
  ''' an own message "base point" give "Move: base point".
  ''' </summary>
  Public ReadOnly Property StatusMessageRecursive As String
    Get
      If Owner Is Nothing Then
        Return lStatusMessage
      Else
        Return Owner.StatusMessageRecursive & lStatusMessage
      End If
    End Get
  End Property

  ''' <summary>
  ''' ResetStatus runs first, so repeated calls replace the previously appended text instead of
  ''' piling it up.
  ''' </summary>
  Protected Friend Overridable Sub AppendStatusMessage(msg As String)
    ResetStatus()
    lCadPanel.StatusMessage &= msg
  End Sub

  Protected ReadOnly Property TransactionArgs As TransactionArgs
    Get
      Return lTransactionArgs
    End Get
  End Property

  ''' <summary>
  ''' Comes from the TransactionArgs, so it exists only after BeginTransaction; the callers here
  ''' treat Nothing as having no owner.
  ''' </summary>
  Protected ReadOnly Property Owner As tTransactor
    Get
      Return lTransactionArgs.Owner
    End Get
  End Property

  ''' <summary>
  ''' Activating twice would add each handler a second time and run it twice per event. Under a
  ''' debugger this throws; without one, the call goes on.
  ''' </summary>
  Public Overridable Sub [Resume](resetStatus As Boolean, resetPrompt As Boolean)
    If lIsActive AndAlso Debugger.IsAttached Then
      Throw New Exception("Call to tTransactor.Resume while IsActive = True.")
    End If

    lIsActive = True
    SetCursor()
    If resetStatus Then Me.ResetStatus()
    ' Passing lConsolePrompt back in re-shows the current prompt through the overridable
    ' SetConsolePrompt().
    If resetPrompt Then SetConsolePrompt(lConsolePrompt)
    SetHandlers(True)
  End Sub

  ''' <summary>
  ''' Shows the owner's prompt followed by this transactor's own, for example "Copy " plus "Pick
  ''' base point: ".
  ''' </summary>
  Protected Overridable Sub SetConsolePrompt()
    If Owner Is Nothing Then
      lCadPanel.ConsolePrompt = lConsolePrompt
    Else
      lCadPanel.ConsolePrompt = Owner.ConsolePrompt & lConsolePrompt
    End If
  End Sub

  Protected Sub SetConsolePrompt(prompt As String)
    lConsolePrompt = prompt
    SetConsolePrompt()
  End Sub

  Protected Friend Overridable Sub SetCursor()
    lCadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Default)
  End Sub

  ''' <summary>
  ''' Resume passes True and Suspend passes False, so both branches must name the same handlers.
  ''' </summary>
  Protected Overridable Sub SetHandlers(handleEvents As Boolean)
    If handleEvents Then
      AddHandler lCadPanel.ConsoleCommandIssued, AddressOf CadPanelConsole_CommandIssued
      AddHandler lCadPanel.Console.ProcessingMessage,
        AddressOf Me.CadPanelConsole_ProcessingMessage
    Else
      RemoveHandler lCadPanel.ConsoleCommandIssued, AddressOf CadPanelConsole_CommandIssued
      RemoveHandler lCadPanel.Console.ProcessingMessage,
        AddressOf Me.CadPanelConsole_ProcessingMessage
    End If
  End Sub

  Public Overridable Sub Suspend()
    lIsActive = False
    SetHandlers(False)
  End Sub

End Class
