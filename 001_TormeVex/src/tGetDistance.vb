Imports MainClassLibrary

''' <summary>
''' Gets a distance, either typed or taken from a base point and the cursor. Enter returns
''' DefaultValue and Escape cancels. A successful result becomes the default for the next use of
''' this instance.
''' </summary>
Public Class tGetDistance
  Inherits tTransactorConstrained

  Private lDefaultValue As Double
  Protected lFirstPrompt As String = "Enter distance or first point: "
  Private lReturnValue As Double
  Protected lNextPrompt As String = "Enter distance or next point: "  '<-- on two-point entry


  Public Event DistanceChanged(sender As Object, e As System.EventArgs)


  Overrides ReadOnly Property AllowPreviousPoint As Boolean
    Get
      Return False  'lengths have no 'previous point', lengths have no points and this is what AllowPreviousPoint refers to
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

  Public ReadOnly Property ReturnValue As Double
    Get
      Return lReturnValue
    End Get
  End Property

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance 'triggers the interpreter in Cursor
    ' A caller may set BasePoint before beginning. The dialogue then starts at the second point,
    ' and DistanceChanged is raised at once with the base-to-cursor distance.
    If BasePoint Is Nothing Then 'this is the first point so the arguments have one-point prompting
      SetConsolePrompt(lFirstPrompt & DefaultDistanceString)
    Else
      TrackingPoint = Vector2d.ConvertFrom(CadPanel.CursorCP.LocationWCS)           'convert the location to Vector2d
      AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated         'set the handler to detect the next change
      lReturnValue = Vector2d.Distance(TrackingPoint, BasePoint)
      SetConsolePrompt(lNextPrompt & DefaultDistanceString)                         'this is the second (and last) point on two-point dialogues
      OnDistanceChanged(New EventArgs)                                                      'moved here from TrackingPoint_Validated
    End If
  End Sub

  Private Function DefaultDistanceString() As String
    ' The default is shown in the panel's length units, using the tracking format.
    Return " [" & Units.GetFormattedString(lDefaultValue, CadPanel.LengthUnits, CadPanel.LengthUnits, CadPanel.LengthFormatTracking.Format) & "] "
  End Function

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    ' The handler exists only once a tracking point was made. It is removed first so that no
    ' DistanceChanged follows the end.
    If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None 'un-trigger the interpreter in Cursor
    ' Enter also passes through here, which stores the unchanged default again.
    If result = TransactorResultEnum.Successful Then lDefaultValue = ReturnValue
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Protected Friend Overrides Sub HandleEnteredData()
    ' A typed distance ends the dialogue in either state. Otherwise a pick with a base point
    ' ends it with the cursor's distance, and a pick without one becomes the base point.
    If CadPanel.CursorCP.ResponseType = CadPanelCursor.ResponseTypeEnum.Distance Then
      lReturnValue = CadPanel.CursorCP.ReturnDistance
      EndTransaction(TransactorResultEnum.Successful, "")
    ElseIf HasBasePoint Then
      lReturnValue = CadPanel.CursorCP.ReturnDistance
      EndTransaction(TransactorResultEnum.Successful, "")
    Else 'this is the first of two points
      TrackingPoint = Vector2d.ConvertFrom(CadPanel.CursorCP.ReturnLocation)                  'convert the location to Vector2d
      AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated                   'set the handler to detect the next change
      ' The clone keeps the base point fixed while the tracking point follows the cursor.
      BasePoint = TrackingPoint.Clone                                                         'the tracking and base-points become exact when entered (does not bind like generic set)
      SetConsolePrompt(lNextPrompt & DefaultDistanceString)                                   'for two-point dialogues the console changes to request the next point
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
      Case "U"
        'return to the last point input (only applicable to two-point dialogues, o/w wrong response is 'get-out')

        'clear the two-point settings:
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated 'clear the old base handler if any
        BasePoint = Nothing                                                      'clear the old base point (not an exact point on two-point dialogues)
        TrackingPoint = Nothing                                                  'clear the tracking point 
        ' Back to one-point prompting. The next pick makes a new base point.
        SetConsolePrompt(lFirstPrompt & DefaultDistanceString)
    End Select
  End Sub

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "GetDistance")
  End Sub

  Protected Sub OnDistanceChanged(e As EventArgs)
    RaiseEvent DistanceChanged(Me, e)
  End Sub

  Private Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
    ' The value is read from the cursor interpreter, not recomputed from BasePoint and
    ' TrackingPoint.
    lReturnValue = CadPanel.CursorCP.ReturnDistance
    OnDistanceChanged(New EventArgs)
  End Sub

End Class
