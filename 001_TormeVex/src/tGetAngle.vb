Imports MainClassLibrary

''' <summary>
''' Gets an angle in radians, either typed or taken from a base point and the cursor. Enter
''' returns DefaultValue, Escape cancels, and "R" asks for a reference angle. A successful result
''' becomes the default for the next use of this instance.
''' </summary>
Public Class tGetAngle
  Inherits tTransactorConstrained

  Protected lFirstPrompt As String = "Enter angle or first point: "
  Private lDefaultValue As Double
  Protected lNextPrompt As String = "Enter angle or next point: "  '<-- on two-point entry
  Private lReturnValue As Double


  Public Event AngleChanged(sender As Object, e As System.EventArgs)


  Overrides ReadOnly Property AllowPreviousPoint As Boolean
    Get
      Return False  'angles have no 'previous point', angles have no points and this is what AllowPreviousPoint refers to
    End Get
  End Property

  Public Overrides Property ConsolePrompt As String
    Get
      Return MyBase.ConsolePrompt
    End Get
    Set(value As String)
      ' Prompts are always built from FirstPrompt or NextPrompt plus the bracketed default, so a
      ' prompt set directly here would lose the default.
      Throw New Exception("The 'ConsolePrompt' property should not be set directly; set the 'FirstPrompt' and 'NextPrompt' properties instead. This allows for proper treatment of the default value.")
    End Set
  End Property

  <Units("rad")> _
  Public Property DefaultValue As Double
    Get
      Return lDefaultValue
    End Get
    Set(value As Double)
      lDefaultValue = value
    End Set
  End Property

  Public Property FirstPrompt As String
    Get
      Return lFirstPrompt
    End Get
    Set(value As String)
      lFirstPrompt = value
    End Set
  End Property

  Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
    Get
      ' "R" is accepted before and after the first point. "U" is accepted only once a base point
      ' exists, so the "U" branch below can rely on TrackingPoint being set.
      If cmd = "R" Then Return True

      'as a general rule we never return to a former state, 'undo' means 'get out, back to the beginning'
      '(note that in case of two-point dialogues a similar response appears when none yet entered ... when in doubt 'out')
      If HasBasePoint AndAlso cmd = "U" Then Return True

      Return False
    End Get
  End Property

  Public Property NextPrompt As String
    Get
      Return lNextPrompt
    End Get
    Set(value As String)
      lNextPrompt = value
    End Set
  End Property

  <Units("rad")> _
  Public ReadOnly Property ReturnValue As Double
    Get
      Return lReturnValue
    End Get
  End Property

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle 'triggers the interpreter in Cursor
    ' A caller may set BasePoint before beginning. The dialogue then starts at the second point,
    ' and AngleChanged is raised at once so listeners get a value before the cursor moves.
    If BasePoint Is Nothing Then 'this is the first point so the arguments have one-point prompting
      SetConsolePrompt(lFirstPrompt & DefaultAngleString)
    Else
      TrackingPoint = Vector2d.ConvertFrom(CadPanel.CursorCP.LocationWCS)                   'convert the location to Vector2d
      AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated                 'set the handler to detect the next change
      lReturnValue = Vector2d.Angle(TrackingPoint - BasePoint)
      SetConsolePrompt(lNextPrompt & DefaultAngleString)                                    'this is the second (and last) point on two-point dialogues
      OnAngleChanged(New EventArgs)                                                                 'moved here from TrackingPoint_Validated
    End If
  End Sub

  Private Function DefaultAngleString() As String
    Return " [" & CadPanel.AngleFormatTracking.GetFormattedString(lDefaultValue, CadPanel.RadianUnits) & "] "
  End Function

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    ' The handler exists only once a tracking point was made. It is removed first so that no
    ' AngleChanged follows the end.
    If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None 'un-trigger the interpreter in Cursor
    ' Enter also passes through here, which stores the unchanged default again.
    If result = TransactorResultEnum.Successful Then DefaultValue = lReturnValue
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Sub GetRefAngle_TransactionEnded(e As TransactionArgs)
    ' The nested reference entry has ended, so this transactor takes input again before it ends
    ' or re-prompts.
    [Resume](False, False)
    Select Case e.Result
      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      Case TransactorResultEnum.Failed
        ' A failed reference entry ends this dialogue as Canceled, not Failed, and keeps the
        ' nested message.
        EndTransaction(TransactorResultEnum.Canceled, "failed; " & e.ReturnMessage)
      Case TransactorResultEnum.Successful
        ' The nested transactor's EndTransaction set InterpretMode to None, so the angle
        ' interpreter is switched back on.
        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
        Dim ltrans As tGetAngle = DirectCast(e.Transactor, tGetAngle)  'the temporary transaction which begun this
        ReferenceAngle = ltrans.ReturnValue
        If HasBasePoint Then
          ' The default bracket is not re-added here. SetConsolePrompt() adds the reference
          ' angle text only when a base point exists.
          lConsolePrompt = lNextPrompt
        Else
          lConsolePrompt = lFirstPrompt
        End If
        SetConsolePrompt()
    End Select
  End Sub

  Protected Friend Overrides Sub HandleEnteredData()
    ' A typed angle ends the dialogue in either state. Otherwise a pick with a base point ends
    ' it with the cursor's angle, and a pick without one becomes the base point.
    If CadPanel.CursorCP.ResponseType = CadPanelCursor.ResponseTypeEnum.Angle Then
      lReturnValue = CadPanel.CursorCP.ReturnAngle
      EndTransaction(TransactorResultEnum.Successful, "")
    ElseIf HasBasePoint Then
      lReturnValue = CadPanel.CursorCP.ReturnAngle
      EndTransaction(TransactorResultEnum.Successful, "")
    Else 'this is the first of two points
      TrackingPoint = Vector2d.ConvertFrom(CadPanel.CursorCP.ReturnLocation)                  'convert the location to Vector2d
      AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated                   'set the handler to detect the next change
      ' The clone keeps the base point fixed while the tracking point follows the cursor.
      BasePoint = TrackingPoint.Clone                                                         'the tracking and base-points become exact when entered (does not bind like generic set)
      SetConsolePrompt(lNextPrompt & DefaultAngleString)                                     'for two-point dialogues the console changes to request the next point
      'at this point the TrackingPoint_Validated handler will be called whenever the tracking-point changes
    End If
  End Sub

  Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter
        lReturnValue = lDefaultValue
        EndTransaction(TransactorResultEnum.Successful, "") 'end the transaction with data returned
      Case ConsoleControlEnum.Escape
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
    End Select
  End Sub

  Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
    Select Case cmd
      Case "R"
        'request the input of an angle relative to the reference line   
        Dim loffs As tGetAngle = New tGetAngle(CadPanel)
        SetConsolePrompt("Reference angle: ")
        ' Suspend comes before the nested begin so that clicks go only to the reference entry.
        Suspend()  'no clicks allowed while the angle is being entered
        loffs.BeginTransaction(New TransactionArgs(Me, AddressOf GetRefAngle_TransactionEnded, Nothing, True))   'begin the temporary angle input transaction

      Case "U"
        'return to the last point input (only applicable to two-point dialogues, o/w wrong response is 'get-out')

        'clear the two-point settings:
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated 'clear the old base handler if any
        BasePoint = Nothing                                                      'clear the old base point (not an exact point on two-point dialogues)
        TrackingPoint = Nothing                                                  'clear the tracking point 
        ' Back to one-point prompting. The next pick makes a new base point.
        SetConsolePrompt(lFirstPrompt & DefaultAngleString)
    End Select
  End Sub

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "GetAngle")
  End Sub

  Protected Sub OnAngleChanged(e As EventArgs)
    RaiseEvent AngleChanged(Me, e)
  End Sub

  Protected Overrides Sub SetConsolePrompt()
    If HasBasePoint Then  'ReferenceAngle is defined
      If Owner Is Nothing Then 'could not get InsertViaCursor to work without unimportant modifications so coded this
        ' Without an owner, the prompt stands alone. With one, the owner's prompt is put in
        ' front.
        CadPanel.ConsolePrompt = lConsolePrompt & "(reference angle =" & CadPanel.AngleFormatTracking.GetFormattedString(ReferenceAngle, CadPanel.RadianUnits) & ") "
      Else
        CadPanel.ConsolePrompt = Owner.ConsolePrompt & lConsolePrompt & "(reference angle =" & CadPanel.AngleFormatTracking.GetFormattedString(ReferenceAngle, CadPanel.RadianUnits) & ") "
      End If
    Else
      MyBase.SetConsolePrompt()
    End If
  End Sub

  Private Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
    ' The value is read from the cursor interpreter, not recomputed from BasePoint and
    ' TrackingPoint.
    lReturnValue = CadPanel.CursorCP.ReturnAngle
    OnAngleChanged(New EventArgs)
  End Sub


End Class
