''' <summary>
''' Sets arc segments at selected grips of entities whose entity class implements IcArcData.
''' BeginTransaction filters both the current entity selection and the grip selection. If grips
''' remain, it applies them directly. Otherwise it clears the entity selection, suspends itself and
''' runs the selector in grip-sync mode, whose callback resumes it. SetArcSegments applies each
''' grip, counts those that could not be set and ends the transaction with a result based on that
''' count. hasPostSelected records which path was taken, so entities chosen through the selector are
''' deselected at the end.
''' </summary>
Public Class tSetArcSegment
  Inherits tTransactor
  Implements ItCommand

#Region "Member Variables"

  Private hasPostSelected As Boolean

#End Region ' Member Variables

#Region "Methods"

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Remove from the current selection all entities
    ' that can't have their arc data set via a grip.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)

    ' Remove all grips that can't be set from the current grip selection.
    CadPanel.SelectedGrips.FilterCurrentSelection(AddressOf FilterEntities, AddressOf FilterGrips, False)

    If CadPanel.SelectedGrips.Count = 0 Then
      ' Note: sync entities is set to true, so any entity
      ' selection that is already made is cleared first.
      hasPostSelected = True
      If CadPanel.SelectedEntityCount > 0 Then
        CadPanel.DeselectEntities(False)
      End If ' deselect entities

      ' Enter grip selection mode.
      Suspend()

      With CadPanel.Selector
        .EntityFilter = AddressOf FilterEntities
        .GripFilter = AddressOf FilterGrips
        .SelectionMode = tSelector.SelectionModeEnum.GripsSyncEntities
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      End With ' selector

    Else
      hasPostSelected = False
      SetArcSegments()

    End If

  End Sub ' BeginTransaction

  ''' <summary>
  ''' Deselection also happens here so that failure paths, which never reach SetArcSegments, still
  ''' clear the entities chosen through the selector.
  ''' </summary>
  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

    If hasPostSelected Then
      CadPanel.DeselectEntities(True)
    End If

    MyBase.EndTransaction(result, returnMessage)
  End Sub ' EndTransaction

  Private Function FilterEntities(ByVal e As eEntity) As Boolean
    If e.IsLocked Then
      Return False

    ElseIf Not GetType(IcArcData).IsAssignableFrom(e.EntityClass.GetType()) Then
      Return False
    End If

    Return True
  End Function ' FilterEntities

  ''' <summary>
  ''' Keeps only grips whose point the entity class reports as settable. The DirectCast throws
  ''' InvalidCastException if the entity class does not implement IcArcData, so a grip must only
  ''' reach this after FilterEntities has accepted its entity.
  ''' </summary>
  Private Function FilterGrips(ByVal g As Grip) As Boolean
    With DirectCast(g.Entity.EntityClass, IcArcData)
      Return .CanSetArcData(g.Entity, g.GrippedPoint, "")
    End With ' ctl
  End Function ' FilterGrips

#End Region ' Methods

#Region "Constructors"

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "SetArcSegment")

    StatusMessage = "Set arc segment:"
  End Sub ' New

#End Region ' Constructors

#Region "Transactor Callbacks"

  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    Dim selector As tSelector = DirectCast(e.Transactor, tSelector)
    [Resume](False, False)

    ' Only the grip count decides here; the selector's result is not examined.
    If CadPanel.SelectedGrips.Count = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no grips selected.")

    Else
      SetArcSegments()

    End If ' grip selected

  End Sub ' Selector_TransactionEnded

#End Region ' Transactor Callbacks

  Private Sub SetArcSegments()
    Dim ctl As IcArcData
    Dim entity As eEntity
    Dim entities As MainClassLibrary.List(Of eEntity)
    Dim gripCount As Integer
    Dim invalidGrips As Integer

    Dim gripSelection As GripSelection = CadPanel.SelectedGrips
    gripCount = gripSelection.Count

    entities = New MainClassLibrary.List(Of eEntity)

    CadPanel.CurrentEntityList.Open()

    ' Several grips can belong to one entity. The IsOpen check opens each entity only once, and
    ' the entities list holds exactly those opened here so each is closed once below.
    For Each grip In gripSelection
      entity = grip.Entity
      ctl = DirectCast(entity.EntityClass, IcArcData)

      If Not entity.IsOpen Then
        entity.Open()
        entities.Add(entity, False)
      End If ' entity.IsOpen

      ' A grip whose arc segment cannot be set is counted instead of stopping the loop, so the
      ' remaining grips are still applied.
      If Not ctl.SetArcSegment(entity, grip.GrippedPoint, "") Then
        invalidGrips += 1
      End If ' arc set
    Next grip ' grip

    ' Close any open entities.
    For Each entity In entities
      entity.Close("")
    Next entity ' entity

    CadPanel.CurrentEntityList.Close()

    If hasPostSelected Then
      CadPanel.DeselectEntities(True)
    End If ' hasPostSelected

    ' gripCount is at least 1 here, since both callers run this only with a non-empty grip
    ' selection. For example, 3 grips with 1 failure end Successful with "succeeded except in (1)
    ' places.", while 3 failures end Failed.
    If invalidGrips = gripCount Then
      ' None of the grips selected.
      EndTransaction(TransactorResultEnum.Failed, "failed; no valid grips.")

    ElseIf invalidGrips > 0 Then
      EndTransaction(TransactorResultEnum.Successful, "succeeded except in (" & invalidGrips.ToString() & ") places.")

    Else
      EndTransaction(TransactorResultEnum.Successful, "succeeded.")

    End If ' invalidGrips = gripCount
  End Sub ' SetArcSegments

#Region "ItCommand"

  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
  Private lCommands() As String = {"SetArcSegment", "sas"}
  Private lEnabled As Boolean = True

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return CadPanel.CommandCategoryEnum.Edit
    End Get
  End Property

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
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

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_SetArcSegment
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Set arc segment."
    End Get
  End Property

#End Region ' ItCommand

End Class ' tSetArcSegment
