' Implements a command that moves drawing entities into an existing block. The user picks one
' unlocked block reference, then picks entities that the block's definition accepts; those
' entities are taken out of the current entity list, transformed and added to the definition.
' Control passes through selector callbacks. BeginTransaction starts a single-entity pick or
' reuses an existing selection, SelectBlock_TransactionEnded records the reference and definition
' and starts the second pick, and SelectEntities_TransactionEnded performs the move. The picked
' reference, definition and entities are held in fields until EndTransaction clears them.
Imports MainClassLibrary

Public Class tBlockAddEntities : Inherits tTransactor
  Implements ItCommand

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "BlockAddEntities")
    lStatusMessage = "Add entities to block: "
  End Sub

#Region "Mark"

  Private blockReference As eBlockReference
  Private blockDefinition As BlockDefinition
  Private entities As New List(Of eEntity)

#End Region

#Region "Command"

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 2
    End Get
  End Property

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property
  ''' <summary>
  ''' These are the command names accepted for this tool: the full name and the short alias ba.
  ''' </summary>
  Private Shadows lCommands() As String = New String() {"BlockAddEntities", "ba"}

  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(ByVal Value As Boolean)
      lEnabled = Value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property
  Private lEnabled As Boolean = True
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_BlockAddEnts
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Add entities to block."
    End Get
  End Property

#End Region

#Region "Entry"

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Deselect object of unallowable type.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterBlockEntities, False)

    ' Suspend runs on both paths, so the unconditional Resume in SelectBlock_TransactionEnded is
    ' always paired.
    Suspend()

    If CadPanel.SelectedEntityCount = 0 Then
      'Pick block
      Dim sel As tSelector = CadPanel.Selector
      With sel
        .EntityFilter = AddressOf FilterBlockEntities
        .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
      End With
      Me.SetConsolePrompt("Select block entity: ")
      sel.BeginTransaction(New TransactionArgs(Me, AddressOf SelectBlock_TransactionEnded, Nothing))
    Else
      ' A block reference survived the filter, so the pick is skipped and the callback runs at
      ' once.
      SelectBlock_TransactionEnded(Nothing)
    End If

  End Sub

#End Region

#Region "Virtual"

  Private Function FilterBlockEntities(e As eEntity) As Boolean
    If e.IsLocked OrElse Not GetType(eBlockReference).IsAssignableFrom(e.GetType) Then Return False
    Return True
  End Function

  Private Function FilterEntities(e As eEntity) As Boolean
    ' Reads blockDefinition, so this filter works only after SelectBlock_TransactionEnded has set
    ' that field.
    If e.IsLocked OrElse Not blockDefinition.CanAddEntity(e) Then Return False
    Return True
  End Function

#End Region

#Region "Draw"

  Protected Friend Overrides Sub DrawTemp(g As System.Drawing.Graphics)
    eEntity.Draw(blockReference, New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.SelectedTemp Or DrawContextEnum.Highlight, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
    MyBase.DrawTemp(g)
  End Sub

#End Region

#Region "Reset"

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

    ' Remove references.
    blockDefinition = Nothing
    blockReference = Nothing
    entities.Clear()

    MyBase.EndTransaction(result, returnMessage)

  End Sub

#End Region

#Region "SelectBlock"

  Protected Overridable Sub SelectBlock_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    If CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no block selected.")
      Return
    End If

    ' Get the block reference and definition.
    blockReference = CType(CadPanel.SelectedEntities(0), eBlockReference)
    blockDefinition = blockReference.BlockDefinition

    ' Deselect current.
    CadPanel.DeselectEntities(True)

    ' Select entities to add.
    Me.SetConsolePrompt("Select entities to add: ")
    Dim sel As tSelector = CadPanel.Selector
    With sel
      .EntityFilter = AddressOf FilterEntities
    End With
    Suspend()
    sel.BeginTransaction(New TransactionArgs(Me, AddressOf SelectEntities_TransactionEnded, Nothing, True))

  End Sub

  Protected Overridable Sub SelectEntities_TransactionEnded(e As TransactionArgs)

    [Resume](False, False)

    If CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
      Return
    End If

    ' Add temp entities to block.
    entities.AddRange(CadPanel.SelectedEntities)
    CadPanel.DeselectEntities(True)

    ' Remove entities from current list.
    CadPanel.CurrentEntityList.Open()
    CadPanel.CurrentEntityList.RemoveRange(entities)
    CadPanel.CurrentEntityList.Close()

    ' Reset scale and transform.
    Dim ee As eEntity, errmsg As String
    For Each ee In entities
      ' Each entity is rebound to the block's entity list and transformed by the reference's
      ' transform. The last argument is the block's annotation scale divided by the drawing's; for
      ' example, a block scale of 1 over a drawing scale of 4 passes 0.25.
      eEntity.SetEntityList(ee, blockDefinition.entityList, 0)
      ee.Open()
      ee.EntityClass.Transform(ee, blockReference.Transform, True, blockDefinition.AnnotationScale / CadPanel.CurrentEntityList.AnnotationScale)
      errmsg = ""
      ee.Close(errmsg)
    Next

    ' Add temp entities into block.
    CadPanel.BlockDictionary.Open()
    blockDefinition.Open()
    errmsg = ""
    blockDefinition.AddEntities(entities, Nothing, errmsg)
    blockDefinition.Close()
    CadPanel.BlockDictionary.Close()

    EndTransaction(TransactorResultEnum.Successful, "successful.")

  End Sub


#End Region

End Class
