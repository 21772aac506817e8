' Adds selected shape entities as fills or holes to one or more unlocked compound-shape entities.
' The command is a chain of sub-transactions: each step suspends this transactor, and the next
' callback resumes it. The steps are main entities (picked, or taken from the current selection),
' then shapes, then fill or hole, then whether to delete the shapes. Edits go to clones kept in a
' list parallel to the originals. The originals are assigned to only in the last step, which also
' optionally removes the shapes, all inside one Open/Close of the current entity list. Any cancel
' or failure before that point ends the command without assigning to the originals, and
' EndTransaction clears the three lists.
Imports MainClassLibrary

Public Class tAddShapes
    Inherits tTransactor
    Implements ItCommand

    ''' <summary>
    ''' Compound-shape entities to edit; kept index-aligned with MainEntityClones.
    ''' </summary>
    Private mainEntities As New List(Of eEntity)
    ''' <summary>
    ''' Working clones of MainEntities at the same index; both lists lose the same index when a
    ''' clone proves invalid.
    ''' </summary>
    Private mainEntityClones As New List(Of IeCompoundShape)
    ''' <summary>
    ''' Shape entities added to every main entity; DrawTemp also draws them highlighted while the
    ''' later prompts run.
    ''' </summary>
    Private shapes As New List(Of eEntity)
    ''' <summary>
    ''' Yes/No prompt whose ReturnValue is compared with DialogResult.Yes to decide whether the
    ''' shapes are removed.
    ''' </summary>
    Private getDeleteShape As tGetKeyWord
    ''' <summary>
    ''' Keyword prompt whose ReturnValue is Fill or Hole.
    ''' </summary>
    Private getShapeType As tGetKeyWord
    ''' <summary>
    ''' Command names, including the alias crop.
    ''' </summary>
    Private lCommands As String() = New String() {"AddShapes", "as", "crop"}
    Private lEnabled As Boolean = True

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "AddShapes")
        Me.lStatusMessage = "Add shapes to entity: "
        Me.getShapeType = New tGetKeyWord(cp)
        Me.getShapeType.SetKeyWords(New String() {"Fill", "Hole"}, Nothing)
        Me.getDeleteShape = New tGetKeyWord(cp)
        Me.getDeleteShape.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TormeVex.TransactionArgs)
        MyBase.BeginTransaction(e)
        ' The current selection is first reduced to unlocked compound shapes.
        Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterCompoundShapeEntities, False)
        ' Suspend runs on both branches because SelectMainEntity_TransactionEnded always calls
        ' Resume, whether the selector reaches it or it is called directly with Nothing.
        Me.Suspend()
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' Ask the user to select the entities that will have new shapes added.
            With Me.CadPanel.Selector
                .EntityFilter = AddressOf FilterCompoundShapeEntities
                Me.SetConsolePrompt("Select main entities that will add new shapes: ")
                .BeginTransaction(New TransactionArgs(Me,
                                                      AddressOf SelectMainEntity_TransactionEnded,
                                                      Nothing))
            End With
        Else
            ' At least one entity to be edited is selected.
            Me.SelectMainEntity_TransactionEnded(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Only unlocked IeCompoundShape entities can be main entities.
    ''' </summary>
    Private Function FilterCompoundShapeEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked = False AndAlso GetType(IeCompoundShape).IsAssignableFrom(e.GetType) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Only unlocked IeShape entities can be added as fills or holes.
    ''' </summary>
    Private Function FilterShapeEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked = False AndAlso GetType(IeShape).IsAssignableFrom(e.GetType) Then
            Return True
        Else
            Return False
        End If
    End Function
    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        ' draw all shape polygons in an alternate color signifying selected objects.
        If Me.Shapes.Count > 0 Then
            Dim da As New DrawArgs(Me.CadPanel.CurrentEntityList,
                                   g,
                                   Me.CadPanel,
                                   Me.CadPanel,
                                   DrawContextEnum.SelectedTemp Or DrawContextEnum.Highlight,
                                   Me.CadPanel.DisplayAlternateColors,
                                   Me.CadPanel.BackColor)
            eEntity.Draw(Me.Shapes, da)
        End If
        MyBase.DrawTemp(g)
    End Sub
    ''' <summary>
    ''' Clearing all three lists lets the next run start empty, whatever step ended this one.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        Me.MainEntities.Clear()
        Me.MainEntityClones.Clear()
        Me.shapes.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    ''' <summary>
    ''' Applies the chosen shape type to every clone, drops the clones that become invalid, and then
    ''' asks about deleting the shapes.
    ''' </summary>
    Protected Overridable Sub GetShapeType_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)
        Dim meClone As IeCompoundShape
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim listIndex As Integer
                ' A While loop is used because removing an entry must not advance listIndex.
                While listIndex < Me.MainEntities.Count
                    meClone = Me.MainEntityClones(listIndex)
                    meClone.Open()
                    ' Any answer other than Fill adds the shapes as holes.
                    If Me.getShapeType.ReturnValue = "Fill" Then
                        meClone.AddFillRange(Me.Shapes)
                    Else
                        meClone.AddHoleRange(Me.Shapes)
                    End If
                    ' When Close returns False, the entity and its clone are removed at the same
                    ' index, and the entry that moves into that slot is checked next. Example:
                    ' with three main entities where the second fails, indexes 0, 1 (removed) and
                    ' 1 are checked, and two entities remain.
                    If meClone.Close("") = True Then
                        listIndex += 1
                    Else
                        ' this shape did not result in a valid entity.
                        Me.MainEntities.RemoveAt(listIndex)
                        Me.MainEntityClones.RemoveAt(listIndex)
                    End If
                End While
                ' If every clone failed there is nothing to write, so the command fails before the
                ' deletion prompt.
                If Me.MainEntities.Count = 0 Then
                    Me.EndTransaction(TransactorResultEnum.Failed, "Selected shapes resulted in invalid entities.")
                Else
                    ' Ask the user if shapes will be removed after they've been added to the mainEntity.
                    Me.SetConsolePrompt("Delete shapes after they've been added? ")
                    ' Pairs with the Resume in GetDeleteShape_TransactionEnded.
                    Me.Suspend()
                    Me.getDeleteShape.BeginTransaction(New TransactionArgs(Me,
                                                                           AddressOf GetDeleteShape_TransactionEnded,
                                                                           Nothing, True))
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The only step that changes the drawing. Both answers write the clones; Yes also removes the
    ''' shapes, and both happen inside a single Open/Close of the current entity list.
    ''' </summary>
    Protected Overridable Sub GetDeleteShape_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' re-assign mainEntityClones to mainEntities
                Me.CadPanel.CurrentEntityList.Open()
                For listIndex As Integer = 0 To Me.MainEntities.Count - 1
                    ' Each clone is assigned into the original at the same index, which relies on
                    ' the two lists staying aligned.
                    eEntity.Assign(Me.MainEntityClones(listIndex), Me.MainEntities(listIndex))
                Next

                ' delete selected shapes if user chooses to do so.
                If getDeleteShape.ReturnValue = DialogResult.Yes Then
                    ' The shapes are removed only after they have been added to every remaining
                    ' clone.
                    Me.CadPanel.CurrentEntityList.RemoveRange(Me.Shapes)
                End If
                Me.CadPanel.CurrentEntityList.Close()
                Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
        End Select
    End Sub
    ''' <summary>
    ''' Reached from the selector or called directly with Nothing; e is not read.
    ''' </summary>
    Protected Overridable Sub SelectMainEntity_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' no entity was selected, end the transaction.
            EndTransaction(TransactorResultEnum.Failed, "failed; no entity selected.")
        Else
            ' add main entity(ies) to a list
            Me.Mainentities.AddRange(Me.CadPanel.SelectedEntities)

            ' clone all mainentities which will allow a return to original 
            ' state if the user cancels adding shapes to the main entity.
            For Each entity As eEntity In Me.mainEntities
                ' The cast holds because both entry paths only admit entities that pass
                ' FilterCompoundShapeEntities.
                Me.mainEntityClones.Add(CType(entity.Clone, IeCompoundShape), False)
            Next

            ' entity(ies) saved to a list, deselect all selected entities
            Me.CadPanel.DeselectEntities(True)

            ' describe number of mainentities
            Dim selectionCount As Integer = Me.MainEntities.Count
            ' The prompt names the entity class for one entity and gives the count otherwise, for
            ' example "(3) entities selected; ...".
            If selectionCount = 1 Then
                Me.SetConsolePrompt("Entity type '" & Me.MainEntities(0).EntityClass.Name & "' selected; " &
                                    "now select shapes to add to the main entity. ")
            Else
                Me.SetConsolePrompt("(" & selectionCount.ToString & ") entities selected; " &
                                    "now select shapes to add to the main entity. ")
            End If

            ' get shapes from user
            With Me.CadPanel.Selector
                ' The selector now offers only shapes, and its result arrives in
                ' SelectShapes_TransactionEnded.
                .EntityFilter = AddressOf FilterShapeEntities
                ' Pairs with the Resume in SelectShapes_TransactionEnded.
                Me.Suspend()
                .BeginTransaction(New TransactionArgs(Me,
                                                               AddressOf SelectShapes_TransactionEnded,
                                                               Nothing, True))
            End With
        End If
    End Sub
    ''' <summary>
    ''' Ends with failure if no shapes were selected; otherwise it stores the shapes and asks
    ''' whether they are fills or holes.
    ''' </summary>
    Protected Overridable Sub SelectShapes_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' no shapes were selected, end the transaction.
            EndTransaction(TransactorResultEnum.Failed, "failed; no shapes selected.")
        Else
            ' add shapes to list: entity(ies) saved to a list, deselect all selected entities
            Me.Shapes.AddRange(Me.CadPanel.SelectedEntities)
            ' The shapes leave the panel selection; DrawTemp shows them from the Shapes list
            ' instead.
            Me.CadPanel.DeselectEntities(True)

            ' describe number of shapes
            Me.SetConsolePrompt("Are shapes fills or holes? ")
            ' Pairs with the Resume in GetShapeType_TransactionEnded.
            Me.Suspend()
            Me.getShapeType.BeginTransaction(New TransactionArgs(Me,
                                                                 AddressOf GetShapeType_TransactionEnded,
                                                                 Nothing, True))
        End If
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' EnabledChanged is raised on every assignment, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_AddShapes
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Add shapes to an entity, e.g. an image or hatch."
        End Get
    End Property

End Class
