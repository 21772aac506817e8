' Base for transactors that work with the panel's constrained cursor: Resume engages CursorCP with
' this transactor and Suspend disengages it. SetHandlers is overridden empty, so none of the base
' console or key handlers are subscribed. Subclasses implement HandleEnteredData and keep state
' here: a base point and a tracking point, each with a flag that follows whether it is set, and a
' pending entity drawn as temporary graphics. EndTransaction clears that state unless KeepPoints
' is set.
Imports System.Drawing
Imports MainClassLibrary

Public MustInherit Class tTransactorConstrained : Inherits tTransactor

  Private lBasePoint As MainClassLibrary.Vector2d
  Private lHasBasePoint As Boolean
  ''' <summary>
  ''' SetCursor chooses between these two modes depending on whether the snap constraint is active.
  ''' </summary>
  Private lCursorModeDefault As CadPanelCursor.CursorModeEnum =
    CadPanelCursor.CursorModeEnum.CrossHairs
  Private lCursorModeSnapping As CadPanelCursor.CursorModeEnum =
    CadPanelCursor.CursorModeEnum.CrossHairsWithSnapZone
  Private lHasTrackingPoint As Boolean
  Private lKeepPoints As Boolean
  Private lNewEntity As eEntity
  Private lPendingEntity As eEntity
  Private lReferenceAngle As Double
  Private lSuppressTrackingLine As Boolean
  Private lTrackingPoint As MainClassLibrary.Vector2d

  Public Sub New(ByVal cp As CadPanel, ByVal name As String)
    MyBase.New(cp, name)
  End Sub

  ''' <summary>
  ''' By default this is true only when there is no base point, so the prompt then shows the
  ''' cursor's previous point.
  ''' </summary>
  Public Overridable ReadOnly Property AllowPreviousPoint As Boolean
    Get
      Return Not HasBasePoint
    End Get
  End Property

  Public Property BasePoint As Vector2d
    Get
      Return lBasePoint
    End Get
    Set(value As Vector2d)
      ' HasBasePoint follows the value, so setting Nothing clears it.
      lBasePoint = value
      lHasBasePoint = (value IsNot Nothing)
    End Set
  End Property

  Public Property CursorModeDefault As CadPanelCursor.CursorModeEnum
    Get
      Return lCursorModeDefault
    End Get
    Set(value As CadPanelCursor.CursorModeEnum)
      lCursorModeDefault = value
    End Set
  End Property

  Public Property CursorModeSnapping As CadPanelCursor.CursorModeEnum
    Get
      Return lCursorModeSnapping
    End Get
    Set(value As CadPanelCursor.CursorModeEnum)
      lCursorModeSnapping = value
    End Set
  End Property

  ''' <summary>
  ''' The base draws the owner's graphics first; the pending entity is then drawn with the panel's
  ''' normal context, alternate-color setting and background.
  ''' </summary>
  Protected Friend Overrides Sub DrawTemp(g As Graphics)
    MyBase.DrawTemp(g)

    If PendingEntity IsNot Nothing Then
      eEntity.Draw(PendingEntity, New DrawArgs(lPendingEntity.EntityList, g, CadPanel, CadPanel,
        DrawContextEnum.Normal, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
    End If
  End Sub

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

    ' The base runs first, so the result callback still sees PendingEntity, BasePoint and
    ' TrackingPoint; they are cleared only afterwards.
    MyBase.EndTransaction(result, returnMessage)

    lPendingEntity = Nothing
    ' With KeepPoints set, both points stay set into the next transaction.
    If lKeepPoints = False Then
      TrackingPoint = Nothing
      BasePoint = Nothing
    End If

  End Sub

  Protected Friend MustOverride Sub HandleEnteredData()

  Public ReadOnly Property HasBasePoint As Boolean
    Get
      Return lHasBasePoint
    End Get
  End Property

  Public ReadOnly Property HasTrackingPoint As Boolean
    Get
      Return lHasTrackingPoint
    End Get
  End Property

  Public Property KeepPoints As Boolean
    Get
      Return lKeepPoints
    End Get
    Set(value As Boolean)
      lKeepPoints = value
    End Set
  End Property

  Public Property NewEntity As eEntity
    Get
      Return lNewEntity
    End Get
    Protected Set(value As eEntity)
      lNewEntity = value
    End Set
  End Property

  Public Property PendingEntity As eEntity
    Get
      Return lPendingEntity
    End Get
    Protected Set(value As eEntity)
      lPendingEntity = value
    End Set
  End Property

  <Units("rad")> Public Property ReferenceAngle As Double
    Get
      Return lReferenceAngle
    End Get
    Set(value As Double)
      lReferenceAngle = value
    End Set
  End Property

  Public Overridable ReadOnly Property SnapToPendingEntity As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub [Resume](resetStatus As Boolean, resetPrompt As Boolean)
    MyBase.Resume(resetStatus, resetPrompt)

    CadPanel.CursorCP.Engage(Me)
  End Sub

  Protected Overrides Sub SetConsolePrompt()

    ' Appends the previous point's coordinates after the prompt, formatted with the panel's length
    ' units and tracking format and followed by a space. The base point is used when one is set.
    ' With the default AllowPreviousPoint, that branch is reached only if an override allows
    ' previous points while a base point exists.
    If AllowPreviousPoint Then

      Dim previousPoint As Vector2d
      If HasBasePoint Then
        previousPoint = BasePoint
      Else
        previousPoint = CadPanel.CursorCP.PreviousPoint
      End If
      Dim coordinates As String =
        Units.GetFormattedString(previousPoint, CadPanel.LengthUnits,
        CadPanel.LengthFormatTracking.Format) &
        " "

      If Owner Is Nothing Then
        CadPanel.ConsolePrompt = lConsolePrompt & coordinates
      Else
        CadPanel.ConsolePrompt = Owner.ConsolePrompt & lConsolePrompt &
           coordinates
      End If
    Else
      MyBase.SetConsolePrompt()
    End If

  End Sub

  ''' <summary>
  ''' Replaces the base default cursor; Resume calls this, so the mode reflects the snap state at
  ''' the moment of activation.
  ''' </summary>
  Protected Friend Overrides Sub SetCursor()
    If CadPanel.CursorCP.SnapConstraint.Active Then
      CadPanel.CursorCP.SetMode(lCursorModeSnapping)
    Else
      CadPanel.CursorCP.SetMode(lCursorModeDefault)
    End If
  End Sub

  ''' <summary>
  ''' Empty and without MyBase, so console commands and key messages are not subscribed for this
  ''' class or its subclasses.
  ''' </summary>
  Protected Overrides Sub SetHandlers(handleEvents As Boolean)
  End Sub

  ''' <summary>
  ''' The base Suspend runs first, then the cursor is released, undoing what Resume engaged.
  ''' </summary>
  Public Overrides Sub Suspend()
    MyBase.Suspend()
    CadPanel.CursorCP.Disengage(Me)
  End Sub

  Public Overridable Property SuppressTrackingLine As Boolean
    Get
      Return lSuppressTrackingLine
    End Get
    Set(value As Boolean)
      lSuppressTrackingLine = value
    End Set
  End Property

  Public Property TrackingPoint As Vector2d
    Get
      Return lTrackingPoint
    End Get
    Protected Set(value As Vector2d)
      lTrackingPoint = value
      lHasTrackingPoint = (value IsNot Nothing)
    End Set
  End Property

End Class
