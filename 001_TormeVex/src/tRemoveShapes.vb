''' <summary>
''' Removes chosen fill and hole shapes from compound-shape entities. All edits go to clones of the
''' selected entities, and the clones are copied onto the originals only after the user answers the
''' keep/delete prompt.
''' </summary>
Public Class tRemoveShapes
  Inherits tTransactor
  Implements ItCommand

#Region "Member Variables"

  Private getDeleteShape As tGetKeyWord

  ''' <summary>
  ''' True when this command made the entity selection itself, so EndTransaction clears that
  ''' selection again.
  ''' </summary>
  Private hasPostSelected As Boolean

  Private mainEntities As New MainClassLibrary.List(Of eEntity)

  ''' <summary>
  ''' Paired by index with mainEntities: clone i belongs to entity i. Both lists must be filled and
  ''' cleared together.
  ''' </summary>
  Private mainEntityClones As New MainClassLibrary.List(Of IeCompoundShape)

  ''' <summary>
  ''' Holds every removed fill and hole, with no two entries for which IsSameShapeAs is true.
  ''' </summary>
  Private shapes As New MainClassLibrary.List(Of eEntity)

#End Region ' Member Variables

#Region "Methods"

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Drops locked and non-compound entities from an existing selection, so the count test below
    ' only counts usable entities.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterCompoundShapeEntities, False)

    Suspend()

    If CadPanel.SelectedEntityCount = 0 Then

      ' Select the entities from which shapes are to be removed;
      ' these entities must be compound shapes.
      hasPostSelected = True
      With CadPanel.Selector
        .EntityFilter = AddressOf FilterCompoundShapeEntities
        SetConsolePrompt("Select entities from which shapes are to be removed: ")
        .BeginTransaction(New TransactionArgs(Me, AddressOf SelectMainEntity_TransactionEnded, Nothing))
      End With ' selector

    Else
      hasPostSelected = False
      ' The callback does not read its argument, so passing Nothing is enough here.
      SelectMainEntity_TransactionEnded(Nothing)

    End If ' selected entity count = 0

  End Sub ' BeginTransaction

  Protected Friend Overrides Sub DrawTemp(g As System.Drawing.Graphics)
    ' The clones only exist once the main entities are chosen, so before that only the base
    ' drawing runs.
    If mainEntityClones.Count > 0 Then

      Dim DrawArgs As New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel,
                                   DrawContextEnum.Highlight Or DrawContextEnum.Selected,
                                   CadPanel.DisplayAlternateColors, CadPanel.BackColor)

      eEntity.Draw(mainEntityClones, DrawArgs)

      ' Removed shapes get the SelectedTemp context to tell them apart from the reduced main
      ' entities.
      DrawArgs.Context = DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp
      eEntity.Draw(shapes, DrawArgs)
    End If

    MyBase.DrawTemp(g)
  End Sub ' DrawTemp 

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

    ' Empties all working lists, so the next BeginTransaction on this instance starts with nothing
    ' left over.
    mainEntities.Clear()
    mainEntityClones.Clear()

    shapes.Clear()

    If hasPostSelected Then
      CadPanel.DeselectEntities(True)
    End If

    MyBase.EndTransaction(result, returnMessage)
  End Sub ' EndTransaction

  Private Function FilterCompoundShapeEntities(ByVal e As eEntity) As Boolean
    If e.IsLocked Then
      Return False

    ElseIf Not GetType(IeCompoundShape).IsAssignableFrom(e.GetType()) Then
      Return False
    End If

    Return True
  End Function ' FilterCompoundShapeEntities

  ''' <summary>
  ''' Ends the command, or on success applies the clones and, on "No", keeps the removed shapes as
  ''' separate entities.
  ''' </summary>
  Protected Overridable Sub GetDeleteShape_TransactionEnded(e As TransactionArgs)
    [Resume](False, False)

    Select Case e.Result
      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")

      Case TransactorResultEnum.Failed
        EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

      Case TransactorResultEnum.Successful

        ' Update the current entity list:
        ' - replace the main entities with the modified main entity clones 
        '   that don't contain the selected shapes;
        ' - if the user doesn't want to delete the shapes, then add them to the
        '   current entity list.

        CadPanel.CurrentEntityList.Open()

        ' Replace the main entities with the modified main entity clones.
        For i As Integer = 0 To mainEntities.Count - 1
          ' Relies on the index pairing of mainEntities and mainEntityClones.
          eEntity.Assign(mainEntityClones(i), mainEntities(i))
        Next i ' main entity

        ' If the user doesn't want to delete the shapes, then add them back to the 
        ' current entity list.
        If getDeleteShape.ReturnValue = DialogResult.No Then
          ' Only on "No". A "Yes" leaves the removed shapes out of the list, which deletes them.
          CadPanel.CurrentEntityList.AddRange(shapes)
        End If ' remove shapes

        CadPanel.CurrentEntityList.Close()
        EndTransaction(TransactorResultEnum.Successful, "successful.")
    End Select ' result
  End Sub ' GetDeleteShape_TransactionEnded

#End Region ' Methods

#Region "Constructors"

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "RemoveShapes")

    lStatusMessage = "Remove shapes: "

    getDeleteShape = New tGetKeyWord(cp)
    ' Yes/No keywords; the answer is read back as a DialogResult in
    ' GetDeleteShape_TransactionEnded.
    getDeleteShape.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
  End Sub ' New

#End Region ' Constructors

#Region "Transactor Callbacks"

  Protected Overridable Sub SelectMainEntity_TransactionEnded(e As TransactionArgs)
    [Resume](False, False)

    Dim mainEntityCount As Integer

    ' The selector can end with nothing selected, for example when the user picks nothing.
    If CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no entity selected.")

    Else

      ' Make copies of the main entities and use the copies for
      ' drawing the main entities with the current (highlighed) color.
      mainEntities.AddRange(CadPanel.SelectedEntities)

      For Each mainEntity In mainEntities
        ' Added in the same order as mainEntities, so clone i matches entity i.
        mainEntityClones.Add(mainEntity.Clone, False)
      Next mainEntity

      CadPanel.Regen()

      mainEntityCount = mainEntities.Count

      If mainEntityCount = 1 Then
        SetConsolePrompt("Entity type '" & mainEntities(0).EntityClass.Name & "' selected; " &
                         "now select shapes to remove from the main entity. ")
      Else
        SetConsolePrompt("(" & mainEntityCount.ToString() & ") entities selected; " &
                         "now select shapes to remove from the main entities. ")
      End If ' main entity count = 1

      With CadPanel.Selector
        ' DrawAndPreview keeps SelectionPreview filled, which SelectShapes_TransactionEnded uses
        ' to find the affected main entities.
        .SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview

        Suspend()
        .BeginTransaction(New TransactionArgs(Me, AddressOf SelectShapes_TransactionEnded,
                                              Nothing, True, True))

      End With ' CadPanel.Selector

    End If ' selected entities

  End Sub ' SelectMainEntity_TransactionEnded

  ''' <summary>
  ''' Each pick strips the selected fills and holes from the clones and restarts this same selector.
  ''' Enter ends the loop, and fails if nothing was removed.
  ''' </summary>
  Protected Overridable Sub SelectShapes_TransactionEnded(e As TransactionArgs)
    [Resume](False, False)

    With CadPanel.Selector

      Select Case e.Result
        Case TransactorResultEnum.Failed
          EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

        Case TransactorResultEnum.Canceled
          EndTransaction(TransactorResultEnum.Canceled, "canceled.")

        Case TransactorResultEnum.Successful

          ' Add the shapes selected by the user to the master shape list,
          ' make sure there's no duplication.

          If .ExitedByEnterKey Then

            ' Enter before any shape was picked leaves nothing to remove.
            If shapes.Count = 0 Then
              EndTransaction(TransactorResultEnum.Failed, "failed; no shapes selected.")

            Else

              ' Continue on and ask the user if they want to delete the shapes
              ' after they've been removed.

              SetConsolePrompt("Delete shapes after they've been removed? ")

              Suspend()

              getDeleteShape.BeginTransaction(New TransactionArgs(Me, AddressOf GetDeleteShape_TransactionEnded,
                                                                  Nothing, True))
            End If ' shapes.Count = 0

          Else

            ' User selected shapes to remove from the shape profiles or hole profiles
            ' of the main entities.  Remove these selected shapes from the main entities,
            ' the modified (reduced) main entities are drawn as part of feedback in the
            ' next selection transaction; these main entities will become part of the 
            ' final entity list when the user presses the enter key.
            ' 
            ' The shapes selected by the user may come from any of the main entities 
            ' which are still currently selected (in the preview).

            Dim mainEntityClone As IeCompoundShape
            Dim selectNeighbor As Boolean
            Dim mainEntity As IeCompoundShape

            ' Holds the fills and holes to be removed from a main entity.
            Dim feature As New MainClassLibrary.List(Of IeShape)

            For i As Integer = 0 To mainEntities.Count - 1
              mainEntity = mainEntities(i)

              ' Only main entities still in the preview are edited. Index i addresses both paired
              ' lists.
              If .SelectionPreview.Contains(mainEntity) Then

                mainEntityClone = mainEntityClones(i)

                ' Open/Close brackets the fill and hole removals on the clone.
                mainEntityClone.Open()

                ' Remove any shapes selected by the user from the main entity.
                ' Don't add shapes that are already in the shape list.

                ' Remove fills from the copy.
                feature.Clear()
                ' Matches are collected first and removed after the loop, so Fills is not changed
                ' while it is enumerated.
                For Each fill As IeShape In mainEntityClone.Fills
                  If eEntity.Selects(fill, .ActiveSelector) Then
                    feature.Add(fill, False)

                    selectNeighbor = False

                    ' A shape equal to one already collected, such as the same shape on two main
                    ' entities, is still removed from this clone but stored in shapes only once.
                    For Each shape As IeShape In shapes
                      If fill.IsSameShapeAs(shape) Then
                        selectNeighbor = True
                        Exit For
                      End If ' same shape as
                    Next shape

                    If Not selectNeighbor Then shapes.Add(fill, False)
                  End If ' fills selected
                Next fill ' shape

                mainEntityClone.RemoveFillRange(feature)

                ' Remove holes from the copy.
                feature.Clear()
                For Each hole As IeShape In mainEntityClone.Holes
                  If eEntity.Selects(hole, .ActiveSelector) Then
                    If eEntity.Selects(hole, .ActiveSelector) Then
                      feature.Add(hole, False)

                      selectNeighbor = False

                      For Each shape As IeShape In shapes
                        If hole.IsSameShapeAs(shape) Then
                          selectNeighbor = True
                          Exit For
                        End If ' same shape as
                      Next shape

                      If Not selectNeighbor Then shapes.Add(hole, False)
                    End If ' holes selected
                  End If ' filter shapes
                Next hole ' shape

                mainEntityClone.RemoveHoleRange(feature)

                mainEntityClone.Close("")
              End If ' main entity in preview
            Next i ' main entity

            ' Redraws so DrawTemp shows the reduced clones and the shapes collected so far.
            CadPanel.Refresh()

            ' Now continue on.
            .SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview

            ' Suspended again while the selector runs; the selector's callback resumes this
            ' command.
            Suspend()

            .BeginTransaction(New TransactionArgs(Me, AddressOf SelectShapes_TransactionEnded,
                                                  Nothing, True, True))
          End If ' selector.ExitedByEnterKey
      End Select ' result

    End With ' CadPanel.Selector

  End Sub ' SelectShapes_TransactionEnded

#End Region ' Transactor Callbacks

#Region "ItCommand"

  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
  Private lCommands() As String = {"RemoveShapes", "rs"}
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
      Return My.Resources.Icon_RemoveShapes
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Remove shapes from entity."
    End Get
  End Property

#End Region ' ItCommand

End Class ' tRemoveShapes
