''' <summary>
''' Reverses the point order of selected entities whose entity class implements IcReversePoints.
''' BeginTransaction first drops locked or unsupported entities from the current selection. If
''' nothing remains, it suspends itself and runs the panel's selector with the same filter, and the
''' selector's callback resumes it. Otherwise it works on the pre-selection at once. Both paths end
''' in ReversePoints, which makes the edit and finishes the transaction.
''' </summary>
Public Class tReversePoints
  Inherits tTransactor
  Implements ItCommand

#Region "Methods"

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Remove from the current selection all entities
    ' that can't have their points reversed.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)

    ' An empty selection after filtering means the user must still pick entities. Suspend comes
    ' before handing control to the selector, which later calls Selector_TransactionEnded.
    If CadPanel.SelectedEntityCount = 0 Then

      ' Enter selection mode.
      Suspend()

      With CadPanel.Selector
        .EntityFilter = AddressOf FilterEntities
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      End With ' selector

    Else
      ReversePoints()
    End If ' selected entity count = 0

  End Sub ' BeginTransaction

  ''' <summary>
  ''' Accepts an entity only if it is unlocked and its EntityClass, not the entity itself,
  ''' implements IcReversePoints. ReversePoints depends on this so its DirectCast succeeds for every
  ''' selected entity.
  ''' </summary>
  Private Function FilterEntities(ByVal e As eEntity) As Boolean
    If e.IsLocked Then
      Return False

    ElseIf Not GetType(IcReversePoints).IsAssignableFrom(e.EntityClass.GetType()) Then
      Return False
    End If

    Return True
  End Function ' FilterEntities

  ''' <summary>
  ''' Reverses the points.
  ''' </summary>
  Private Sub ReversePoints()

    ' The reversals are made between Open and Close of the current entity list, and EndTransaction
    ' runs only after Close.
    CadPanel.CurrentEntityList.Open()

    ' Reverse the points of the selected entities.
    For Each entity As eEntity In CadPanel.SelectedEntities
      DirectCast(entity.EntityClass, IcReversePoints).ReversePoints(entity)
    Next entity ' entity

    CadPanel.CurrentEntityList.Close()

    EndTransaction(TransactorResultEnum.Successful, "successful")

  End Sub ' ReversePoints

#End Region ' Methods

#Region "Constructors"

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "ReversePoints")

    lStatusMessage = "Reverse the order of points: "
  End Sub ' New

#End Region ' Constructors

#Region "Transactor Callbacks"

  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    Dim selector As tSelector = DirectCast(e.Transactor, tSelector)
    [Resume](False, False)

    ' The selector's result is not examined here; only the selection count decides. With zero
    ' selected the command fails, otherwise the points are reversed.
    If CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")

    Else
      ReversePoints()

    End If ' entity selected

  End Sub ' Selector_TransactionEnded

#End Region ' Transactor Callbacks

#Region "ItCommand"

  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
  Private lCommands() As String = {"ReversePoints", "rev"}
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
      Return My.Resources.Icon_ReversePoints
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Reverse the order of points."
    End Get
  End Property

#End Region ' ItCommand

End Class ' tReversePoints
