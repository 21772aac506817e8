' Provides two console commands that create offset copies of drawing geometry: tOffset offsets a
' whole entity and tOffsetSegment offsets selected boundary segments. Each command runs as a chain
' of child transactors: a distance prompt, then a selector, then a point prompt that picks the
' side, and then it loops back to selection so several offsets can be made with one distance. The
' parent suspends itself before starting each child and resumes in that child's callback. The
' shared oneAdded flag turns a later cancel or failure into an overall Successful result once
' anything has been created.
Option Explicit On
Option Infer Off
Imports MainClassLibrary.Extensions

#Region " tOffset "
Public Class tOffset
  Inherits tTransactorFree
  Implements ItCommand

#Region " Private Class Variables "
  ''' <summary>
  ''' Built once in the constructor and reused; its ReturnValue is checked after the prompt and read
  ''' again for every offset, so one distance applies to the whole run.
  ''' </summary>
  Private getDist As tGetDistance 'Distance Transactor
  ''' <summary>
  ''' Set True after the first offset entity is added and reset in EndTransaction, so each run
  ''' starts as False.
  ''' </summary>
  Private oneAdded As Boolean 'Entity was added so transaction abort is considered successful
#End Region

#Region " ItCommand Variables and Properties "

  ''' <summary>
  ''' Console names that start this command, filled in by the constructor.
  ''' </summary>
  Private lCommands As String()
#End Region

#Region " ItClass Members "

#Region "ItCommand Events "
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
#End Region

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Offset Entities"
    End Get
  End Property

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_Offset
    End Get
  End Property

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 4
    End Get
  End Property

  Private lEnabled As Boolean = True
  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(ByVal value As Boolean)
      lEnabled = value
      ' The event is raised on every set, even when the value does not change.
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

#End Region

#Region " ctors "
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "Offset")
    lCommands = {"Offset", "o"}
    getDist = New tGetDistance(cp)
  End Sub

#End Region


#Region " Transaction Members "
  ''' <summary>
  ''' Runs the selection filter first so a leftover preselection can be reused by SetSelector, then
  ''' suspends and hands control to the distance prompt; the flow continues in
  ''' GetDistance_TransactionEnded.
  ''' </summary>
  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

    'Start transaction.
    MyBase.BeginTransaction(e)

    CadPanel.DeselectByFilterCurrentSelection(AddressOf EntityFilter, False)
    lStatusMessage = "Offset entity: "

    Suspend()
    getDist.BeginTransaction(New TransactionArgs(Me, AddressOf GetDistance_TransactionEnded, Nothing))
  End Sub

  Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter, ConsoleControlEnum.Escape
        ' Enter and Escape both cancel the command; other console controls are ignored here.
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
    End Select
  End Sub

  Protected Friend Overloads Overrides Sub DrawTemp(ByVal g As Graphics)
    ' Draws the current selection highlighted as a temporary selection before the base class draws
    ' its own overlay.
    eEntity.Draw(CadPanel.SelectedEntities, New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
    MyBase.DrawTemp(g)
  End Sub

  ''' <summary>
  ''' Every exit path passes through here, and clearing the selection and oneAdded leaves no state
  ''' behind for the next run.
  ''' </summary>
  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    CadPanel.DeselectEntities(False)
    oneAdded = False
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Function EntityFilter(e As eEntity) As Boolean
    ' Accepts only unlocked entities whose entity class implements IcOffset, which is what lets
    ' GetPoint_TransactionEnded cast the selected entity's class to IcOffset.
    If e.IsLocked OrElse Not GetType(IcOffset).IsAssignableFrom(e.EntityClass.GetType) Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' A distance of 0.0 or below ends the command as Failed; for example 2.5 continues to selection
  ''' and 0.0 stops here.
  ''' </summary>
  Private Sub GetDistance_TransactionEnded(e As TransactionArgs)

    ' Resumes before branching because each branch either ends this transaction or starts a new
    ' child, which suspends again.
    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Successful
        If getDist.ReturnValue > 0.0 Then 'Got a distance
          SetSelector() 'Set Selection
        Else  'Offset distance must be positive
          EndTransaction(TransactorResultEnum.Failed, "failed; offset distance must be greater than zero.")
        End If

      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")

      Case TransactorResultEnum.Failed
        EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

    End Select
  End Sub

  ''' <summary>
  ''' Offsets the selected entity toward the picked point by the stored distance, then clears the
  ''' selection and loops back to SetSelector, so the user can keep offsetting until cancelling.
  ''' </summary>
  Private Sub GetPoint_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    Dim tGetPT As tGetPoint = CType(e.Transactor, tGetPoint)

    Select Case e.Result
      Case TransactorResultEnum.Successful
        Dim e0 As eEntity, cOffSet As IcOffset, eNew As eEntity
        ' Only the first selected entity is used; the selector runs in single-entity mode.
        e0 = CadPanel.SelectedEntities(0)
        cOffSet = CType(e0.EntityClass, IcOffset)
        eNew = cOffSet.GetOffsetClone(e0, tGetPT.ReturnValue, getDist.ReturnValue)
        ' A Nothing result from GetOffsetClone is reported in the status bar, but the command
        ' keeps going rather than failing.
        If eNew Is Nothing Then
          lStatusMessage = "Offset entity: invalid, entity not created."
          CadPanel.StatusMessage = lStatusMessage
        Else
          lStatusMessage = "Offset entity: new entity created."
          CadPanel.CurrentEntityList.Open()
          CadPanel.CurrentEntityList.Add(eNew)
          CadPanel.CurrentEntityList.Close()
          oneAdded = True
        End If
        ' Clearing the selection makes SelectedEntityCount zero, so SetSelector prompts for a new
        ' pick instead of reusing the same entity.
        CadPanel.DeselectEntities(False)
        SetSelector() 'Set Selection
      Case TransactorResultEnum.Canceled
        ' Cancelling the point prompt after at least one offset ends as Successful, so the earlier
        ' offsets count as the result.
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If
      Case TransactorResultEnum.Failed
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
        End If
    End Select

  End Sub


  'Selector did end
  Private Sub Selector_TransactionEnded(e As TransactionArgs)

    ' Nothing means SetSelector found an existing selection and ran no selector, so nothing needs
    ' resuming; the code goes straight to the point prompt.
    If e Is Nothing Then
      Suspend()
      Dim getPoint As New tGetPoint(CadPanel)
      getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing, True))
      Exit Sub
    End If

    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Canceled
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "canceled.")
        End If
      Case TransactorResultEnum.Failed
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
        End If
      Case TransactorResultEnum.Successful
        ' The selector can succeed with nothing picked; the command then ends, reporting
        ' Successful only if something was already added.
        If CadPanel.SelectedEntityCount = 0 Then
          If oneAdded Then
            EndTransaction(TransactorResultEnum.Successful, "successful.")
          Else
            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
          End If
        Else
          Suspend()
          Dim getPoint As New tGetPoint(CadPanel)
          getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing, True))
        End If
    End Select
  End Sub

  'Set the selector
  Private Sub SetSelector()
    ' With entities already selected, the selector is skipped and the existing selection goes to
    ' the point step.
    If CadPanel.SelectedEntityCount = 0 Then
      Suspend()
      ' The panel's selector gets this command's filter and mode before each run.
      CadPanel.Selector.EntityFilter = AddressOf EntityFilter
      CadPanel.Selector.SelectionMode = tSelector.SelectionModeEnum.SingleEntity
      CadPanel.Selector.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
    Else 'Selection could be derived from entities that are already selected
      Selector_TransactionEnded(Nothing)
    End If
  End Sub

#End Region

End Class

#End Region

#Region " tOffsetSegment "

Public Class tOffsetSegment
  Inherits tTransactorFree
  Implements ItCommand

#Region " Private Class Variables "
  Private getDist As tGetDistance 'Distance Transactor
  Private oneAdded As Boolean 'Entity was added so transaction abort is considered successful

  ''' <summary>
  ''' Boundary segments taken from the selector after a successful pick; DrawTemp highlights them,
  ''' GetPoint_TransactionEnded offsets them, and EndTransaction resets them to Nothing.
  ''' </summary>
  Private selectedBoundaries As BoundarySegment()
#End Region

#Region " ItCommand Variables and Properties "

  Private lCommands As String()
#End Region

#Region " ItClass Members "

#Region "ItCommand Events "
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
#End Region

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Offset segment of an entity."
    End Get
  End Property

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_OffsetSegment
    End Get
  End Property

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 4
    End Get
  End Property

  Private lEnabled As Boolean = True
  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(ByVal value As Boolean)
      lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

#End Region

#Region " ctors "
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "OffsetSegment")
    lCommands = {"OffsetSegment", "os"}
    getDist = New tGetDistance(cp)
  End Sub
#End Region

#Region " Transaction Members "

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

    'Start transaction.
    MyBase.BeginTransaction(e)

    ' Clears the whole selection at the start, so the first SetSelector call normally starts the
    ' selector.
    CadPanel.DeselectEntities(False)
    lStatusMessage = "Offset segment: "

    Suspend()
    getDist.BeginTransaction(New TransactionArgs(Me, AddressOf GetDistance_TransactionEnded, Nothing))
  End Sub

  Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter, ConsoleControlEnum.Escape
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
    End Select
  End Sub

  Protected Friend Overloads Overrides Sub DrawTemp(ByVal g As Graphics)
    eEntity.Draw(CadPanel.SelectedEntities, New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, CadPanel.DisplayAlternateColors, CadPanel.BackColor))

    ' Segments are drawn only after a selection has filled selectedBoundaries.
    If selectedBoundaries IsNot Nothing Then
      BoundarySegment.Draw(selectedBoundaries, g, Layer.SelectedTempPen(CadPanel.DisplayAlternateColors), CadPanel)
    End If

    MyBase.DrawTemp(g)

  End Sub

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    CadPanel.DeselectEntities(False)
    oneAdded = False
    selectedBoundaries = Nothing
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Function EntityFilter(e As eEntity) As Boolean
    ' Accepts only unlocked entities whose entity class implements IcBoundary.
    If e.IsLocked OrElse Not GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType) Then
      Return False
    Else
      Return True
    End If
  End Function

  Private Sub GetDistance_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Successful
        If getDist.ReturnValue > 0.0 Then 'Got a distance
          SetSelector() 'Set Selection
        Else  'Offset distance must be positive
          EndTransaction(TransactorResultEnum.Failed, "failed; offset distance must be greater than zero.")
        End If

      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")

      Case TransactorResultEnum.Failed
        EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

    End Select
  End Sub

  ''' <summary>
  ''' Offsets each selected segment separately and collects the ones GetOffsetSegment reports as
  ''' created. They are then added in one Open/AddRange/Close pass; for example, three segments with
  ''' two successes report "(2) new entities created."
  ''' </summary>
  Private Sub GetPoint_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Successful
        Dim tGetPT As tGetPoint = CType(e.Transactor, tGetPoint)
        Dim eNew As eEntity = Nothing
        Dim bdryList As New MainClassLibrary.List(Of eEntity)
        For Each bdry As BoundarySegment In selectedBoundaries
          If BoundarySegment.GetOffsetSegment(bdry, tGetPT.ReturnValue, getDist.ReturnValue, eNew) Then
            bdryList.Add(eNew, False)
          End If
        Next

        If bdryList.Count = 0 Then
          lStatusMessage = "Offset segment: invalid, no entities created."
          CadPanel.StatusMessage = lStatusMessage
        Else
          CadPanel.CurrentEntityList.Open()
          CadPanel.CurrentEntityList.AddRange(bdryList)
          CadPanel.CurrentEntityList.Close()
          oneAdded = True
          If bdryList.Count = 1 Then
            AppendStatusMessage("(1) new entity created.")
          Else
            AppendStatusMessage("(" & bdryList.Count.ToString & ") new entities created.")
          End If
        End If
        ' Clears the selection and loops back so further segments can be offset with the same
        ' distance.
        CadPanel.DeselectEntities(False)
        SetSelector() 'Set Selection

      Case TransactorResultEnum.Canceled
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If

      Case TransactorResultEnum.Failed
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
        End If

    End Select

  End Sub


  'Selector did end
  Private Sub Selector_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Canceled
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "canceled.")
        End If
      Case TransactorResultEnum.Failed
        If oneAdded Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
        End If
      Case TransactorResultEnum.Successful
        With CadPanel.Selector
          ' A successful selector run with no boundaries picked ends the command, reporting
          ' Successful only if something was already added.
          If .SelectedBoundaries.Count = 0 Then
            If oneAdded Then
              EndTransaction(TransactorResultEnum.Successful, "successful.")
            Else
              EndTransaction(TransactorResultEnum.Failed, "failed; no boundaries selected.")
            End If
          Else
            ' Stores the selector's boundaries for DrawTemp and the offset step before the point
            ' prompt starts.
            If .SelectedBoundaries.Count > 0 Then selectedBoundaries = .SelectedBoundaries.ToArray
            Suspend()
            Dim getPoint As New tGetPoint(CadPanel)
            getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing, True))
          End If
        End With
    End Select

  End Sub

  'Set the selector
  Private Sub SetSelector()
    If CadPanel.SelectedEntityCount = 0 Then
      Suspend()
      CadPanel.Selector.EntityFilter = AddressOf EntityFilter
      ' Uses the boundary selection mode so the selector fills SelectedBoundaries, which
      ' Selector_TransactionEnded reads.
      CadPanel.Selector.SelectionMode = tSelector.SelectionModeEnum.BoundariesSelectedSingle
      CadPanel.Selector.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
    Else 'Selection could be derived from entities that are already selected
      Selector_TransactionEnded(Nothing)
    End If
  End Sub

#End Region

End Class
#End Region
