' tViewportEdit picks a single viewport that views a layout, either from the current selection or
' through the selector, then hands off to tViewportEditMain and ends itself. tViewportEditMain
' clones every entity seen through the viewport into the current entity list, transformed by the
' viewport's transform. It then freezes the main transactor, swaps in a fresh undo stack and the
' block-edit UI state, and mirrors later list changes into its own entity list. Re-issuing the
' ViewportEdit command asks whether to save, and Ctrl+S saves at once. Saving writes the copies
' back onto their originals, adds new ones, removes deleted ones and places one undo mark on the
' restored stack; otherwise the copies are simply removed.
Imports System.Drawing
Imports MainClassLibrary
Public Class tViewportEdit
	Inherits tTransactor
	Implements ItCommand
	Implements ItEditorByDoubleClick

	''' <summary>
	''' Set by double-click dispatch before the transaction starts; cleared in EndTransaction so it
	''' does not carry over to a later run.
	''' </summary>
	Private lMouseDoubleClickArgs As MouseEventArgs
	Public WriteOnly Property MouseDoubleClickArgs As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
		Set(value As MouseEventArgs)
			lMouseDoubleClickArgs = value
		End Set
	End Property

	Public Overrides ReadOnly Property SuppressUndoMark As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Anything the filter rejects is dropped from the selection first. If nothing remains, this
	''' transactor suspends and runs the selector in single-entity mode with the same filter.
	''' Otherwise Selector_TransactionEnded is called directly with Nothing, which tells it there is
	''' nothing to resume.
	''' </summary>
	Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
		MyBase.BeginTransaction(e)
		CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
		If CadPanel.SelectedEntityCount = 0 Then
			Suspend()
			With CadPanel.Selector
				.EntityFilter = AddressOf FilterEntities
				.SelectionMode = tSelector.SelectionModeEnum.SingleEntity
				.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
			End With
		Else
			Selector_TransactionEnded(Nothing)
		End If
	End Sub

	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		lMouseDoubleClickArgs = Nothing
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	Private Function FilterEntities(ByVal e As eEntity) As Boolean
		' OrElse short-circuits, so the CType to eViewport is only reached for entities that are
		' viewports.
		If Not GetType(eViewport).IsAssignableFrom(e.GetType()) OrElse CType(e, eViewport).LayoutViewed Is Nothing Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' New registers the name "ViewportEdit", which tViewportEditMain later looks up through
	''' GetCommandTransactor to recognise this command.
	''' </summary>
	Private lCommands() As String = {"ViewportEdit", "ved"}
	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp, "ViewportEdit")
	End Sub
	Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
		' A non-Nothing argument means the selector ran while this transactor was suspended.
		If e IsNot Nothing Then [Resume](False, False)
		If CadPanel.SelectedEntityCount = 0 Then
			EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
		Else
			Dim tVPEditMain As tViewportEditMain
			' Index 0 is enough because the earlier deselection or the single-entity selector
			' leaves only filtered eViewport entities.
			Dim vp As eViewport = CType(CadPanel.SelectedEntities(0), eViewport)
			Dim tp As TransformProvider = Nothing
			tVPEditMain = New tViewportEditMain(CadPanel, vp)
			' This transactor ends before the selection is cleared and before the edit session
			' begins.
			EndTransaction(TransactorResultEnum.Successful, "viewport edit mode initiated.")
			CadPanel.DeselectEntities(True)
			tVPEditMain.BeginTransaction(New TransactionArgs(Nothing, Nothing, Nothing))
		End If
	End Sub

	'ItCommand implementation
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
	Private lEnabled As Boolean = True
	Public Property Enabled As Boolean Implements ItCommand.Enabled
		Get
			Return lEnabled
		End Get
		Set(value As Boolean)
			' EventChanged is raised on every set, even when the value does not change.
			lEnabled = value
			RaiseEvent EnabledChanged(Me, New EventArgs)
		End Set
	End Property
	Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_ViewportEdit
		End Get
	End Property
	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Edit entities in layout viewed by viewport."
		End Get
	End Property
	'end ItCommand implementation
End Class


Friend Class tViewportEditMain
	Inherits tMain

	''' <summary>
	''' Each entry is re-enabled in EndTransaction, and the list is then cleared.
	''' </summary>
	Private disabledTransactors As New List(Of ItCommand)
	''' <summary>
	''' Clones currently in the edited list; kept in step with that list by
	''' CadPanel_EntityList_ListChanged and used by EndTransaction to decide what to write back.
	''' </summary>
	Private entities As New List(Of eEntity)
	Private entityDict As New Dictionary(Of eEntity, eEntity) 'entities in viewed layout keyed by their edited copies

	''' <summary>
	''' Both are saved at the start and restored in EndTransaction.
	''' </summary>
	Private frozenUIState As EntityUIState
	Private frozenUndoStack As UndoStack

	Private tSaveChanges As tGetKeyWord
	Private viewport As eViewport
	Private viewportEditInitiator As tViewportEdit

	Public Overrides ReadOnly Property SuppressUndoMark As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
		MyBase.BeginTransaction(e)
		LastCommand = "ved"
		viewport.IsEditing = True
		CadPanel.MainTransactor.Suspend()
		CadPanel.FreezeMainTransactor(Me)
		frozenUndoStack = CadPanel.UndoStack
		CadPanel.UndoStack = New UndoStack(CadPanel)
		' Undo is suppressed while the clones are inserted. The stack is then cleared and
		' re-enabled at the end, so the user's edits start on an empty stack.
		CadPanel.SuppressUndo = True
		CadPanel.EntityUIStateDictionary.FreezeUIStatesExcept(CadPanel.EntityUIStateDictionary.BlockEditUIState)
		frozenUIState = CadPanel.CurrentEntityUIState
		CadPanel.CurrentEntityUIState = CadPanel.EntityUIStateDictionary.BlockEditUIState
		Dim edEnt As eEntity
		Dim lEnt As eEntity
		For Each lEnt In viewport.EntsInView
			' The viewport itself is skipped if it appears among the entities in its own view.
			If lEnt IsNot viewport Then
				edEnt = lEnt.Clone
				eEntity.SetEntityList(edEnt, CadPanel.CurrentEntityList, 0L)
				edEnt.Open()
				edEnt.EntityUIState = CadPanel.CurrentEntityUIState
				' The last argument is the ratio of annotation scales; for example, a
				' viewed-layout scale of 2 and a current-list scale of 0.5 give a factor of 4.
				edEnt.EntityClass.Transform(edEnt, viewport.Transform, False, viewport.LayoutViewed.AnnotationScale / CadPanel.CurrentEntityList.AnnotationScale)
				edEnt.Close("")
				entities.Add(edEnt, False)
				entityDict.Add(edEnt, lEnt)
			End If
		Next
		CadPanel.CurrentEntityList.Open()
		CadPanel.CurrentEntityList.AddRange(entities)
		CadPanel.CurrentEntityList.Close()
		' Handlers are attached only after AddRange, so the clones already in entities are not
		' appended a second time.
		AddHandler CadPanel.CurrentEntityList.ListChanged, AddressOf CadPanel_EntityList_ListChanged
		AddHandler CadPanel.CurrentEntityList.ListChanging, AddressOf CadPanel_EntityList_ListChanging
		CadPanel.UndoStack.Clear()
		CadPanel.SuppressUndo = False
		CadPanel.EnableEditors()
	End Sub

	''' <summary>
	''' A replaced clone is swapped in entities for a new item that has no entityDict key. On save,
	''' the new item is therefore treated as added, and the original of the old clone is treated as
	''' deleted.
	''' </summary>
	Private Sub CadPanel_EntityList_ListChanged(sender As Object, e As ListChangedEventArgs)
		If e.ListChangedType = MainClassLibrary.ListChangedType.AddItems Then
			entities.AddRange(CType(e.ItemsAddedOrRemoved, IEnumerable(Of eEntity)))
		ElseIf e.ListChangedType = MainClassLibrary.ListChangedType.RemoveItems Then
			entities.RemoveRange(e.ItemsAddedOrRemoved)
		ElseIf e.ListChangedType = MainClassLibrary.ListChangedType.ReplaceItem Then
			entities.Replace(CType(e.OldReplacedItem, eEntity), CType(e.NewReplacingItem, eEntity), False)
		End If
	End Sub
	Private Sub CadPanel_EntityList_ListChanging(sender As Object, e As ListChangedEventArgs)
		StatusMessage = "Editing viewport: "
	End Sub
	Protected Overrides Sub CadPanel_FlushAllTransactors(sender As Object, e As EventArgs)
		EndTransaction(TransactorResultEnum.Canceled, "canceled.")
	End Sub
	''' <summary>
	''' An empty response falls back to LastCommand. If either the typed command or the default
	''' command resolves to the ViewportEdit transactor, the save prompt appears instead of a nested
	''' edit starting; all other input goes to the base.
	''' </summary>
	Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
		Dim resp As String = e.Response.ToUpper
		If resp = "" Then resp = LastCommand
		Dim isProfileEditCommand As Boolean
		If e.Control = ConsoleControlEnum.Enter AndAlso CadPanel.CommandIsRegistered(resp) AndAlso CadPanel.GetCommandTransactor(resp) Is viewportEditInitiator Then
			'then command was fired
			isProfileEditCommand = True
		ElseIf commandControl.DefaultCommand IsNot Nothing AndAlso commandControl.DefaultCommand Is viewportEditInitiator Then 'then default command was fired
			isProfileEditCommand = True
		End If
		If isProfileEditCommand Then
			' The session stays suspended while tSaveChanges runs; tracking and the highlighted
			' grip are cleared so nothing reacts to the mouse meanwhile.
			Suspend()
			If lIsTracking Then lIsTracking = False
			highlightedGrip = Nothing
			SetConsolePrompt("Save changes? ")
			tSaveChanges.BeginTransaction(New TransactionArgs(Me, AddressOf SaveChanges_TransactionEnded, Nothing))
		Else
			MyBase.CadPanelConsole_CommandIssued(sender, e)
		End If
	End Sub
	Protected Overrides Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
		Select Case CType(e.Message.Msg, WM_MessageEnum)
			Case WM_MessageEnum.KeyDown
				Dim hotKey As Keys = CType(CInt(e.Message.WParam), Keys)
				' The exact match on ModifierKeys means only Ctrl alone qualifies; Ctrl+Shift+S
				' does not. The message still goes to the base afterwards.
				If (Control.ModifierKeys = Keys.Control) And (hotKey = Keys.S) Then
					EndTransaction(TransactorResultEnum.Successful, "successful.")
				End If
		End Select
		MyBase.CadPanelConsole_ProcessingMessage(sender, e)
	End Sub
	''' <summary>
	''' Selects the entity under the cursor on its own and starts that entity's double-click editor.
	''' This does not happen when the editor is disabled or is the ViewportEdit command itself, so
	''' viewport edits cannot nest.
	''' </summary>
	Protected Overrides Sub CadPanel_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
		If Not IsActive Then Exit Sub
		lIsTracking = False
		pickPointSelector.SyncronizeWithCursor()
		Dim bList As List(Of eEntity) = Nothing
		Dim b As eEntity
		Dim ib As ItEditorByDoubleClick
		If CadPanel.GetSelectionPreview(pickPointSelector, True, Nothing, bList, False) Then
			b = bList(0)
			CadPanel.DeselectEntities(False)
			CadPanel.SelectEntities(New eEntity() {b}, True, SelectionContext.GetNewSelectionContext(pickPointSelector), False, Nothing)
			ib = b.EntityClass.DoubleClickTransactor
			If ib.Enabled AndAlso ib IsNot viewportEditInitiator Then
				highlightedGrip = Nothing
				ib.MouseDoubleClickArgs = e
				CadPanel.BeginTransaction(CType(ib, tTransactor))
			Else
				AppendStatusMessage(" Command '" & ib.Name & "' is not available right now.")
			End If
		End If
	End Sub

	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		' Handlers come off first, so the removals below do not feed back into entities while it
		' is being iterated.
		RemoveHandler CadPanel.CurrentEntityList.ListChanged, AddressOf CadPanel_EntityList_ListChanged
		RemoveHandler CadPanel.CurrentEntityList.ListChanging, AddressOf CadPanel_EntityList_ListChanging
		CadPanel.CurrentEntityUIState = frozenUIState
		frozenUIState = Nothing
		' Sorting by draw order means new entities are collected and added to the layout in
		' stacking order.
		entities.SortStacked(eEntity.DrawOrderComparer)
		If result = TransactorResultEnum.Successful Then
			Dim addLst As New List(Of eEntity)
			Dim removeLst As New List(Of eEntity)
			Dim e As eEntity
			Dim edEnt As eEntity
			viewport.LayoutViewed.EntityList.Open()
			' When the current list is the viewed layout's own list, it is opened only once.
			If CadPanel.CurrentEntityList IsNot viewport.LayoutViewed.EntityList Then CadPanel.CurrentEntityList.Open()
			For Each edEnt In entities
				edEnt.Open()
				edEnt.EntityUIState = CadPanel.CurrentEntityUIState
				edEnt.EntityClass.Transform(edEnt, viewport.Transform, True, viewport.LayoutViewed.AnnotationScale / CadPanel.CurrentEntityList.AnnotationScale)
				edEnt.Close("")
				' A clone with an original has its data copied onto that original; a clone without
				' one is a new entity to add.
				If entityDict.ContainsKey(edEnt) Then
					e = entityDict(edEnt)
					e.Open()
					eEntity.Assign(edEnt, e)
					e.Close("")
				Else
					addLst.Add(edEnt, False)
				End If
			Next
			' In the shared-list case the clones sit in the layout's list, so they are queued for
			' removal with the rest; otherwise they are removed from the current list here.
			If CadPanel.CurrentEntityList Is viewport.LayoutViewed.EntityList Then
				removeLst.AddRange(entities)
			Else
				CadPanel.CurrentEntityList.RemoveRange(entities)
				CadPanel.CurrentEntityList.Close()
			End If
			' Originals whose clones are no longer in entities were deleted during editing.
			For Each edEnt In entityDict.Keys
				If Not entities.Contains(edEnt) Then
					removeLst.Add(entityDict(edEnt), False)
				End If
			Next
			' Anything in both lists is dropped from addLst, so no entity is added and removed in
			' the same pass.
			addLst.RemoveRange(removeLst)
			viewport.LayoutViewed.EntityList.AddRange(addLst)
			viewport.LayoutViewed.EntityList.RemoveRange(removeLst)
			viewport.LayoutViewed.EntityList.Close()
			' One mark on the restored stack covers the whole session, under this transactor's
			' name.
			frozenUndoStack.PlaceUndoMark(Name)
		Else
			' Unsaved or cancelled sessions only remove the clones; the originals were never
			' opened.
			CadPanel.CurrentEntityList.Open()
			CadPanel.CurrentEntityList.RemoveRange(entities)
			CadPanel.CurrentEntityList.Close()
		End If
		CadPanel.UndoStack = frozenUndoStack
		CadPanel.EntityUIStateDictionary.ThawStates()
		Dim t As ItCommand
		For Each t In disabledTransactors
			t.Enabled = True
		Next
		viewport.IsEditing = False
		viewport = Nothing
		viewportEditInitiator = Nothing
		disabledTransactors.Clear()
		entities.Clear()
		frozenUndoStack = Nothing
		MyBase.EndTransaction(result, returnMessage)
		' The main transactor is thawed and resumed only after the base has ended this session.
		CadPanel.ThawMainTransactor()
		CadPanel.MainTransactor.Resume(False, True)
		CadPanel.StatusMessage = lStatusMessage & returnMessage
	End Sub

	Public Sub New(ByVal cp As CadPanel, ByVal bd As eViewport) 'viewport to edit
		MyBase.New(cp, "ViewportEditMain")
		' The initiator is kept so that CadPanelConsole_CommandIssued and
		' CadPanel_MouseDoubleClick can recognise it.
		viewportEditInitiator = CType(cp.GetCommandTransactor("ViewportEdit"), tViewportEdit)
		viewport = bd
		lStatusMessage = "Editing viewport: "
		tSaveChanges = New tGetKeyWord(cp)
		tSaveChanges.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
	End Sub

	''' <summary>
	''' Cancelling the prompt returns to editing. A prompt failure ends as failed. Yes saves and No
	''' discards.
	''' </summary>
	Private Sub SaveChanges_TransactionEnded(ByVal e As TransactionArgs)
		Select Case e.Result
			Case TransactorResultEnum.Canceled
				[Resume](False, False)
				SetConsolePrompt("")
			Case TransactorResultEnum.Failed
				EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
			Case TransactorResultEnum.Successful
				If tSaveChanges.ReturnValue = System.Windows.Forms.DialogResult.No Then
					EndTransaction(TransactorResultEnum.Canceled, "canceled.")
				Else
					EndTransaction(TransactorResultEnum.Successful, "successful.")
				End If
		End Select
	End Sub

End Class
