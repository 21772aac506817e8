''' <summary>
''' Provides two commands for the panel's transactor framework, and each one exposes its command
''' names, icon, tip text and an Enabled flag through ItCommand. tSpellCheck runs the modal
''' SpellCheckDialog inside a single transaction and ends it Successful on OK or Canceled on any
''' other result. tChangeTextStyle works as a chain of nested transactors: it trims the current
''' selection to unlocked IeTextStyle entities and, if none remain, runs the panel's selector with
''' the same filter. It then prompts through a keyword transactor for a style or a picked text
''' entity and assigns the chosen style to every selected entity. Before each nested step the
''' command suspends itself, and the nested step reports back through a TransactionEnded callback.
''' </summary>
Public Class tSpellCheck
  Inherits tTransactor
  Implements ItCommand
  Private lCommands$() = {"SpellCheck"}
  Private lEnabled As Boolean = True
  Public Overrides ReadOnly Property SuppressUndoMark As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    ' The Using block disposes the dialog once its result has been read.
    Using sd As New SpellCheckDialog(CadPanel)
      If sd.ShowDialog(CadPanel) = DialogResult.OK Then
        EndTransaction(TransactorResultEnum.Successful, "complete.")
      Else
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      End If
    End Using
  End Sub
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "SpellCheck")
    lStatusMessage = "Check spelling: "
  End Sub
  Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 1
    End Get
  End Property
  Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property
  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(value As Boolean)
      ' EnabledChanged is raised on every set, even when the value is unchanged.
      lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property
  Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon16_SpellCheck
    End Get
  End Property
  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Run spell check."
    End Get
  End Property
End Class
Public Class tChangeTextStyle
  Inherits tTransactor
  Implements ItCommand
  Private getTextStyle As tGetKeyWord
  Private lCommands$() = {"ChangeTextStyle", "cts"}
  Private lEnabled As Boolean = True
  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    ' Pre-selected entities get the same filter as interactive selection, so the later cast to
    ' IeTextStyle holds for everything left selected.
    CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterUnlockedIeAnnotation), False)
    If CadPanel.SelectedEntityCount = 0 Then
      ' The command suspends while the selector runs, and Selector_TransactionEnded picks up from
      ' there.
      Suspend()
      With CadPanel.Selector
        .EntityFilter = New EntityFilter(AddressOf FilterUnlockedIeAnnotation)
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      End With
    Else
      InitGetTextStyle()
    End If
  End Sub
  Private Function FilterUnlockedIeAnnotation(e As eEntity) As Boolean
    ' Rejects locked entities and any type that does not implement IeTextStyle.
    If e.IsLocked OrElse Not GetType(IeTextStyle).IsAssignableFrom(e.GetType) Then Return False
    Return True
  End Function
  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    MyBase.EndTransaction(result, returnMessage)
  End Sub
  Private Sub InitGetTextStyle()
    Suspend()
    ' The keywords are rebuilt on each run, so the styles currently defined in the panel are
    ' offered.
    getTextStyle.SetKeyWords(tGetKeyWord.GetTextStyleKeyWordArgs(CadPanel))
    getTextStyle.BeginTransaction(New TransactionArgs(Me, AddressOf GetTextStyle_TransactionEnded, Nothing))
  End Sub
  Private Sub GetTextStyle_TransactionEnded(a As TransactionArgs)
    Select Case a.Result
      Case TransactorResultEnum.Canceled : EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      Case TransactorResultEnum.Failed : EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
      Case TransactorResultEnum.Successful
        Dim tstyle As TextStyle
        ' The return value is a TextStyle when a keyword was chosen, or an entity list when an
        ' entity was picked, in which case the style of the first entity is used.
        Select Case getTextStyle.ReturnValue.GetType
          Case GetType(TextStyle) : tstyle = DirectCast(getTextStyle.ReturnValue, TextStyle)
          Case GetType(MainClassLibrary.List(Of eEntity)) : Dim ie As eEntity = DirectCast(getTextStyle.ReturnValue, MainClassLibrary.List(Of eEntity))(0) : tstyle = DirectCast(ie, IeTextStyle).TextStyle
          ' Any other return type ends the command as Failed before any entity is changed.
          Case Else : EndTransaction(TransactorResultEnum.Failed, "no text style selected.") : Exit Sub
        End Select
        ' The entity list is opened around the whole loop, and each entity is opened and closed
        ' around its own assignment.
        CadPanel.CurrentEntityList.Open()
        For Each ieann In CadPanel.SelectedEntities
          ieann.Open()
          DirectCast(ieann, IeTextStyle).TextStyle = tstyle
          ieann.Close("")
        Next
        CadPanel.CurrentEntityList.Close()
        EndTransaction(TransactorResultEnum.Successful, "successful")
    End Select
  End Sub
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "ChangeTextStyle")
    lStatusMessage = "Change entity text style: "
    ' A single keyword transactor is created per command instance and reused on every run.
    getTextStyle = New tGetKeyWord(cp)
    getTextStyle.ConsolePrompt = "Select text style or pick entity on text style: "
    ' These settings let the prompt accept a single picked entity, limited by
    ' CadPanel.FilterIeText, as well as a typed keyword.
    getTextStyle.ProcessSelection = True : getTextStyle.SelectSingle = True : getTextStyle.SelectionFilter = New EntityFilter(AddressOf CadPanel.FilterIeText)
  End Sub
  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    Dim lSelector As tSelector = DirectCast(e.Transactor, tSelector)
    ' The command resumes before checking what the selector left selected.
    [Resume](False, False)
    If CadPanel.SelectedEntityCount = 0 Then
      ' An empty selection after the selector finishes ends the command without prompting for a
      ' style.
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      InitGetTextStyle()
    End If
  End Sub
#Region "ItemI impl"
  Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 1
    End Get
  End Property
  Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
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
  Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_ChangeTextStyle
    End Get
  End Property
  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Change entity text style."
    End Get
  End Property
#End Region
End Class
