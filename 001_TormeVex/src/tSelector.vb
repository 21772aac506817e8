' Runs an interactive selection session on a CAD panel. A left click with the pick-point selector
' acts on the entities under the cursor. If nothing is hit and the selector type is not Point, the
' click starts tracking a box or crossing line whose second point follows the mouse, and the next
' click or a drag release finishes it through FinishTracking. The selection mode decides what a
' finished pick does: select or deselect entities, select grips, collect boundary segments, or
' record a preview context and end. EndTransaction puts mode, selector type and filters back to
' their defaults, so callers must set them again before each session.
Imports MainClassLibrary

Public Class tSelector
	Inherits tTransactorFree
	Public Enum SelectionModeEnum
		[Default]
		GripsAndEntities
		GripsSyncEntities
		SingleEntity
		DrawAndPreview
		DrawOnly
		Boundaries
		BoundariesSelected
		BoundariesSelectedSingle
	End Enum

#Region "Private Data Members"
	''' <summary>
	''' Selector handed to GetSelectionPreview: the pick-point selector while idle, the box or
	''' crossing line while tracking.
	''' </summary>
	Private lActiveSelector As sSelector
	Private lCrossingLineSelector As sCrossingLine
	Private lEntityFilter As EntityFilter
	Private lGripFilter As GripFilter
	''' <summary>
	''' Set only when Enter or a right click ends the session, so callers can tell that exit apart
	''' from a completed pick.
	''' </summary>
	Private lExitedByEnterKey As Boolean
	Private lFirstPrompt As String
	''' <summary>
	''' True from a click on empty space until FinishTracking or Escape; it decides how MouseMove,
	''' MouseDown and DrawTemp behave.
	''' </summary>
	Private lIsTracking As Boolean
	''' <summary>
	''' Built by the SelectionMode setter for the boundary modes and cleared in EndTransaction; the
	''' EntityFilter getter returns it in place of lEntityFilter.
	''' </summary>
	Private metaFilter As EntityFilter
	Private lNextPrompt As String
	Private lPickPointSelector As sPickPoint
	''' <summary>
	''' Segments gathered in the boundary modes; they add up over several picks within one session
	''' and are cleared only in BeginTransaction.
	''' </summary>
	Private lSelectedBoundaries As New MainClassLibrary.List(Of BoundarySegment)
	''' <summary>
	''' Entities hit by the last pick or "A" command; every handler clears it before refilling it,
	''' so it never mixes two picks.
	''' </summary>
	Private lSelectionPreview As New MainClassLibrary.List(Of eEntity)
	''' <summary>
	''' Filled only in DrawAndPreview and DrawOnly, just before the session ends, and left for the
	''' caller to read afterwards.
	''' </summary>
	Private lSelectionPreviewContext As SelectionContext
	Private lSelectionMode As SelectionModeEnum
	Private lSelectorType As SelectorTypeEnum = SelectorTypeEnum.Box
	''' <summary>
	''' Hover candidate found by MouseMove; MouseDown uses it in place of the full hit list, and Tab
	''' cycles it through singlePreviewSelection.
	''' </summary>
	Private singlePreview As eEntity
	''' <summary>
	''' Position of singlePreview in singlePreviewSelection, or -1 when the cursor is over nothing.
	''' </summary>
	Private singlePreviewIndex As Integer
	Private singlePreviewSelection As New MainClassLibrary.List(Of eEntity)
	Private lWindowBoxSelector As sWindowBoxUI
#End Region

#Region "Constructors"
	''' <summary>
	''' The three selectors are created once and reused for every session; the pick-point selector
	''' is active first.
	''' </summary>
	Friend Sub New(cp As CadPanel)
		MyBase.New(cp, "Selector")

		Me.lMonitorSelected = True

		Me.lPickPointSelector = New sPickPoint(Me.CadPanel)
		Me.lWindowBoxSelector = New sWindowBoxUI(Me.CadPanel, New Vector2d(), New Vector2d)
		Me.lCrossingLineSelector = New sCrossingLine(Me.CadPanel)

		Me.lActiveSelector = Me.lPickPointSelector

		UpdatePrompts()
	End Sub
#End Region

#Region "Public Properties"
	Public ReadOnly Property ActiveSelector As sSelector
		Get
			Return Me.lActiveSelector
		End Get
	End Property
	Public Property EntityFilter As EntityFilter
		Set
			Me.lEntityFilter = Value
		End Set
		Get
			' When metaFilter is set it replaces lEntityFilter for every caller. It is only set in
			' the boundary modes, and it wraps lEntityFilter.
			If metaFilter Is Nothing Then
				Return Me.lEntityFilter
			Else
				Return metaFilter
			End If
		End Get
	End Property
	Public ReadOnly Property ExitedByEnterKey As Boolean
		Get
			Return Me.lExitedByEnterKey
		End Get
	End Property
	Public Property GripFilter As GripFilter
		Set
			Me.lGripFilter = Value
		End Set
		Get
			Return Me.lGripFilter
		End Get
	End Property
	''' <summary>
	''' These letters are the ones HandleCharCommandInternal acts on; any other character is
	''' reported as not handled.
	''' </summary>
	Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
		Get
			Select Case cmd
				Case "A"c, "B"c, "L"c, "P"c
					Return True
				Case Else
					Return False
			End Select
		End Get
	End Property
	Public ReadOnly Property SelectedBoundaries As MainClassLibrary.ReadOnlyList(Of BoundarySegment)
		Get
			Return Me.lSelectedBoundaries.ReadOnlyList
		End Get
	End Property
	Public Property SelectionMode As SelectionModeEnum
		Set(value As SelectionModeEnum)
			Me.lSelectionMode = value
			' Only the boundary modes assign metaFilter. Switching to another mode afterwards
			' leaves the earlier metaFilter in place until EndTransaction clears it.
			If Me.lSelectionMode = SelectionModeEnum.Boundaries OrElse Me.lSelectionMode = SelectionModeEnum.BoundariesSelected OrElse Me.lSelectionMode = SelectionModeEnum.BoundariesSelectedSingle Then
				Me.metaFilter = New EntityFilter(AddressOf FilterBoundaryEntities)
			End If
		End Set
		Get
			Return Me.lSelectionMode
		End Get
	End Property
	Public ReadOnly Property SelectionPreview As MainClassLibrary.ReadOnlyList(Of eEntity)
		Get
			Return Me.lSelectionPreview.ReadOnlyList
		End Get
	End Property
	Public ReadOnly Property SelectionPreviewContext As SelectionContext
		Get
			Return Me.lSelectionPreviewContext
		End Get
	End Property
	Public Property SelectorType As SelectorTypeEnum
		Set(value As SelectorTypeEnum)
			' Returns before any checks when the value is unchanged, so UpdatePrompts is not run
			' again.
			If value = Me.lSelectorType Then Exit Property

			If value = SelectorTypeEnum.Line AndAlso Me.lSelectionMode = SelectionModeEnum.GripsSyncEntities Then Throw New Exception("Crossing line not compatible with Grips selection mode.")

			Me.lSelectorType = value

			' While tracking, the active selector is swapped at once so the next mouse move drives
			' the new shape; while idle only the type is stored, and MouseDown picks the shape
			' later.
			If Me.lIsTracking Then
				If value <> SelectorTypeEnum.Box AndAlso value <> SelectorTypeEnum.Line Then Throw New Exception("Value must be Box or Line.")

				If Me.lSelectorType = SelectorTypeEnum.Box Then
					Me.lActiveSelector = Me.lWindowBoxSelector
				Else
					Me.lActiveSelector = Me.lCrossingLineSelector
				End If
			End If

			UpdatePrompts()
		End Set
		Get
			Return Me.lSelectorType
		End Get
	End Property
#End Region

#Region "Public Methods"
	''' <summary>
	''' Clears the results of the previous session first. They are kept through EndTransaction so
	''' the caller can still read them.
	''' </summary>
	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		Me.lSelectedBoundaries.Clear()
		Me.lActiveSelector = Me.lPickPointSelector
		Me.lSelectionPreview.Clear()
		Me.lSelectionPreviewContext = Nothing
		Me.lExitedByEnterKey = False

		MyBase.BeginTransaction(e)

		Me.SetConsolePrompt(Me.lFirstPrompt)

	End Sub
	''' <summary>
	''' Resets the configuration (filters, mode, selector type, tracking) but not the result lists
	''' or the preview context, which the caller reads after the session ends.
	''' </summary>
	Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
		Me.lEntityFilter = Nothing
		Me.metaFilter = Nothing
		Me.lGripFilter = Nothing
		Me.lSelectionMode = SelectionModeEnum.Default
		Me.lSelectorType = SelectorTypeEnum.Box
		Me.lIsTracking = False
		Me.lMonitorSelected = True
		Me.singlePreview = Nothing
		Me.singlePreviewSelection.Clear()

		MyBase.EndTransaction(result, returnMessage)
	End Sub
	''' <summary>
	''' The tracking shape and the hover highlight never draw together: the hover entity is drawn
	''' only while no box or line is being tracked.
	''' </summary>
	Protected Friend Overrides Sub DrawTemp(g As Drawing.Graphics)
		MyBase.DrawTemp(g)

		If Me.lSelectedBoundaries.Count > 0 Then
			If Me.lSelectedBoundaries.Count > 0 Then
				BoundarySegment.Draw(Me.lSelectedBoundaries, g, Layer.SelectedPen(Me.CadPanel.DisplayAlternateColors), Me.CadPanel)
			End If
		End If

		If Me.lIsTracking Then
			If Me.lSelectorType = SelectorTypeEnum.Box Then
				Me.lWindowBoxSelector.Draw(g)
			Else
				Me.lCrossingLineSelector.Draw(g)
			End If
		ElseIf Me.singlePreview IsNot Nothing Then

			eEntity.Draw(Me.singlePreview, New DrawArgs(Me.singlePreview.EntityList, g, Me.CadPanel, Me.CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedPreview, Me.CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor))
		End If

		'Draw selected grips.
		If Me.lSelectionMode = SelectionModeEnum.GripsAndEntities OrElse Me.lSelectionMode = SelectionModeEnum.GripsSyncEntities Then
			For Each gp As Grip In Me.CadPanel.SelectedGrips
				Grip.DrawSelected(gp, g, Me.CadPanel)
			Next
		End If
	End Sub
#End Region

#Region "Private Methods"
	''' <summary>
	''' Accepts only entities whose EntityClass implements IcBoundary, and then also the caller's
	''' filter if one is set. The boundary branches rely on this, because they DirectCast every
	''' previewed EntityClass to IcBoundary.
	''' </summary>
	Private Function FilterBoundaryEntities(e As eEntity) As Boolean
		If Me.lEntityFilter Is Nothing Then
			Return GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType)
		ElseIf GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType) AndAlso Me.lEntityFilter(e) Then
			Return True
		End If
		Return False
	End Function
	''' <summary>
	''' Runs when the second point of a box or line is given. With hits, it applies them as the mode
	''' requires. Modes that end the session return early and leave the tracking reset to
	''' EndTransaction. With no hits, the two grip modes still pick grips inside the box, and
	''' DrawOnly ends anyway.
	''' </summary>
	Private Sub FinishTracking()
		If Me.lSelectionPreview.Count > 0 Then
			Select Case Me.lSelectionMode
				Case SelectionModeEnum.Default
					' The comparison is an equality, so only Shift held alone subtracts; Shift
					' together with Ctrl selects instead.
					If Control.ModifierKeys = Keys.Shift Then
						Me.CadPanel.DeselectEntities(Me.lSelectionPreview, False)
					Else
						Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectionContext(Me.lWindowBoxSelector), False, Nothing)
					End If

				Case SelectionModeEnum.DrawAndPreview, SelectionModeEnum.DrawOnly
					Me.lSelectionPreviewContext = SelectionContext.GetNewSelectionContext(Me.lWindowBoxSelector)

					Me.EndTransaction(TransactorResultEnum.Successful, "")
					Exit Sub

				Case SelectionModeEnum.GripsAndEntities
					If Control.ModifierKeys = Keys.Shift Then
						Me.CadPanel.DeselectEntities(Me.lSelectionPreview, False)
					Else
						Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectionContext(Me.lWindowBoxSelector), False, Nothing)
					End If

					Me.CadPanel.SelectGrips(Me.lSelectionPreview, Me.lWindowBoxSelector, Me.lGripFilter, Control.ModifierKeys = Keys.Shift, False)

				Case SelectionModeEnum.GripsSyncEntities
					Me.CadPanel.SelectGrips(Me.lSelectionPreview, Me.lWindowBoxSelector, Me.lGripFilter, Control.ModifierKeys = Keys.Shift, False)
					Me.CadPanel.SyncSelectedEntitiesWithSelectedGrips(False)

				Case SelectionModeEnum.SingleEntity
					Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectionContext(Me.lWindowBoxSelector), False, Nothing)

					Me.EndTransaction(TransactorResultEnum.Successful, "")
					Exit Sub

				Case SelectionModeEnum.Boundaries, SelectionModeEnum.BoundariesSelected, SelectionModeEnum.BoundariesSelectedSingle

					' One context taken from the window box is shared by every previewed entity.
					Dim c As SelectionContext = SelectionContext.GetNewSelectionContext(Me.lWindowBoxSelector)

					For Each e As eEntity In Me.lSelectionPreview
						Me.lSelectedBoundaries.AddRange(DirectCast(e.EntityClass, IcBoundary).GetAllBoundaries(e, c))
					Next

					' Keeps only the segments the box itself selects, removing in place. Example:
					' with [a, b, c] where b fails, i stays 0 after a is kept and becomes 1, then
					' b is removed and c moves to index 1, is kept, and i reaches 2.
					If Me.lSelectionMode = SelectionModeEnum.BoundariesSelected OrElse Me.SelectionMode = SelectionModeEnum.BoundariesSelectedSingle Then
						Dim i As Integer

						Do While i < Me.lSelectedBoundaries.Count
							If BoundarySegment.Selects(Me.lSelectedBoundaries(i), Me.lWindowBoxSelector, Me.lWindowBoxSelector.Crossing) Then
								i += 1
							Else
								Me.lSelectedBoundaries.RemoveAt(i)
							End If
						Loop

					End If

					If Me.SelectionMode = SelectionModeEnum.BoundariesSelectedSingle Then
						Me.EndTransaction(TransactorResultEnum.Successful, "")
						Exit Sub
					End If

				Case Else

			End Select

		ElseIf Me.lSelectionMode = SelectionModeEnum.GripsAndEntities Then
			' With no hits, GripsAndEntities picks grips only on already selected entities, while
			' GripsSyncEntities searches the whole current entity list.
			Me.CadPanel.SelectGrips(Me.CadPanel.SelectedEntities, Me.lWindowBoxSelector, Me.lEntityFilter, Me.lGripFilter, Control.ModifierKeys = Keys.Shift, False)
		ElseIf Me.lSelectionMode = SelectionModeEnum.GripsSyncEntities Then
			Me.CadPanel.SelectGrips(Me.CadPanel.CurrentEntityList, Me.lWindowBoxSelector, Me.lEntityFilter, Me.lGripFilter, Control.ModifierKeys = Keys.Shift, False)
			Me.CadPanel.SyncSelectedEntitiesWithSelectedGrips(False)
		ElseIf lSelectionMode = SelectionModeEnum.DrawOnly Then
			Me.EndTransaction(TransactorResultEnum.Successful, "")
			Exit Sub
		End If

		' Returns to the idle state. A rotated box is set back to angle 0 so the next tracking
		' starts from MouseDown's view-angle alignment.
		Me.SetConsolePrompt(Me.lFirstPrompt)
		Me.lIsTracking = False

		If Me.lActiveSelector Is Me.lWindowBoxSelector AndAlso Me.lWindowBoxSelector.Angle <> 0 Then Me.lWindowBoxSelector.Angle = 0

		Me.lActiveSelector = Me.lPickPointSelector

	End Sub
	Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
		'A.Select All 
		'P.Previous selection 
		'B/L Box/Crossing Line Selector 

		Select Case cmd
				'Select all:
			Case "A"c
				' A Point selector type blocks every character command with the same message, here
				' and in the P and B/L branches.
				If Me.SelectorType = SelectorTypeEnum.Point Then
					Me.AppendStatusMessage("Only point selector allowed.")
					Exit Sub
				End If

				' Uses lEntityFilter directly rather than the EntityFilter property, so the
				' boundary metaFilter does not apply to select-all.
				Me.lSelectionPreview.Clear()

				If Me.lEntityFilter Is Nothing Then
					For Each e In Me.CadPanel.CurrentEntityList
						If e.IsSelectable Then Me.lSelectionPreview.Add(e)
					Next
				Else
					For Each e In Me.CadPanel.CurrentEntityList
						If e.IsSelectable AndAlso Me.lEntityFilter(e) Then Me.lSelectionPreview.Add(e)
					Next
				End If

				Select Case Me.lSelectionMode
					Case SelectionModeEnum.Default
						If Control.ModifierKeys = Keys.Shift Then
							Me.CadPanel.DeselectEntities(Me.lSelectionPreview, False)
						Else
							Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectAllSelectionContext, False, Nothing)
						End If

					Case SelectionModeEnum.DrawAndPreview
						Me.lSelectionPreviewContext = SelectionContext.GetNewSelectAllSelectionContext

						Me.EndTransaction(TransactorResultEnum.Successful, "")


					Case SelectionModeEnum.GripsAndEntities
						If Control.ModifierKeys = Keys.Shift Then
							Me.CadPanel.DeselectEntities(Me.lSelectionPreview, False)
						Else
							Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectAllSelectionContext, False, Nothing)
						End If
						' Grips of every previewed entity are added or, with Shift, removed,
						' passing each through lGripFilter when one is set.
						Dim isMinus As Boolean = Control.ModifierKeys = Keys.Shift
						If Me.lGripFilter Is Nothing Then
							For Each e As eEntity In Me.lSelectionPreview
								For Each gp As Grip In e.Grips
									If isMinus Then
										Me.CadPanel.SelectedGrips.Remove(gp)
									Else
										Me.CadPanel.SelectedGrips.Add(gp)
									End If
								Next
							Next
						Else
							For Each e As eEntity In Me.lSelectionPreview
								For Each gp As Grip In e.Grips
									If Me.lGripFilter(gp) Then
										If isMinus Then
											Me.CadPanel.SelectedGrips.Remove(gp)
										Else
											Me.CadPanel.SelectedGrips.Add(gp)
										End If
									End If
								Next
							Next
						End If

					Case SelectionModeEnum.GripsSyncEntities
						Dim isMinus As Boolean = Control.ModifierKeys = Keys.Shift
						If Me.lGripFilter Is Nothing Then
							For Each e As eEntity In Me.lSelectionPreview
								For Each gp As Grip In e.Grips
									If isMinus Then
										Me.CadPanel.SelectedGrips.Remove(gp)
									Else
										Me.CadPanel.SelectedGrips.Add(gp)
									End If
								Next
							Next
						Else
							For Each e As eEntity In Me.lSelectionPreview
								For Each gp As Grip In e.Grips
									If Me.lGripFilter(gp) Then
										If isMinus Then
											Me.CadPanel.SelectedGrips.Remove(gp)
										Else
											Me.CadPanel.SelectedGrips.Add(gp)
										End If
									End If
								Next
							Next
						End If

						' After the grip set changes, the entity selection is made to follow it.
						Me.CadPanel.SyncSelectedEntitiesWithSelectedGrips(False)

					Case SelectionModeEnum.SingleEntity
						Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectAllSelectionContext, False, Nothing)

						Me.EndTransaction(TransactorResultEnum.Successful, "")

					Case Else

				End Select


			Case "P"c
				If Me.SelectorType = SelectorTypeEnum.Point Then
					Me.AppendStatusMessage("Only point selector allowed.")
					Exit Sub
				End If

				' Example: in Default mode with 0 previous entities and 3 previous grips, the
				' first test fails the session with a message; in GripsAndEntities mode with the
				' same counts, it goes on and restores the grips.
				Dim prevSelEnts As Integer = Me.CadPanel.PreviouslySelectedEntities.Count
				Dim prevSelGrips As Integer = Me.CadPanel.PreviouslySelectedGrips.Count

				If ((prevSelEnts = 0 AndAlso Me.lSelectionMode = SelectionModeEnum.Default) OrElse prevSelEnts = 0 AndAlso prevSelGrips = 0) Then
					Me.AppendStatusMessage("No previous selection.")
					Exit Sub
				End If

				If Me.lSelectionMode = SelectionModeEnum.Default OrElse Me.lSelectionMode = SelectionModeEnum.GripsAndEntities Then
					If Me.lEntityFilter Is Nothing Then
						Me.CadPanel.SelectEntities(Me.CadPanel.PreviouslySelectedEntities, False, SelectionContext.GetNewSelectPreviousSelectionContext, False, Nothing)
					Else
						Dim regenEnts As New MainClassLibrary.List(Of eEntity)
						For Each se As eEntity In Me.CadPanel.PreviouslySelectedEntities
							If Me.lEntityFilter(se) Then regenEnts.Add(se)
						Next
						Me.CadPanel.SelectEntities(regenEnts, False, SelectionContext.GetNewSelectPreviousSelectionContext, False, Nothing)

					End If
				End If

				' Previous grips are only added, never removed, whatever modifier keys are held.
				If Me.lSelectionMode = SelectionModeEnum.GripsAndEntities OrElse Me.lSelectionMode = SelectionModeEnum.GripsSyncEntities Then
					For Each gp As Grip In Me.CadPanel.PreviouslySelectedGrips
						If Me.lGripFilter Is Nothing OrElse Me.lGripFilter(gp) Then Me.CadPanel.SelectedGrips.Add(gp)
					Next
				End If


			Case "B"c, "L"c
				If Me.SelectorType = SelectorTypeEnum.Point Then
					Me.AppendStatusMessage("Only point selector allowed.")
					Exit Sub
				End If

				If Me.lSelectionMode = SelectionModeEnum.GripsSyncEntities Then
					Me.AppendStatusMessage("Crossing line selector not applicable for selecting grips.")
					Exit Sub
				End If

				If cmd = "B"c Then
					Me.SelectorType = SelectorTypeEnum.Box
					' A new box starts aligned to the view angle, as MouseDown also does when
					' tracking begins.
					Me.lWindowBoxSelector.Angle = Me.CadPanel.ViewAngle
				Else
					Me.SelectorType = SelectorTypeEnum.Line
				End If

				' The prompt follows the tracking state, so switching the shape halfway through a
				' drag still asks for the second point.
				If Me.lIsTracking Then
					Me.SetConsolePrompt(Me.lNextPrompt)
				Else
					Me.SetConsolePrompt(Me.lFirstPrompt)
				End If

			Case Else

		End Select

	End Sub

#End Region

#Region "Event Handling"
	''' <summary>
	''' Enter ends successfully. Escape first abandons any tracking and cancels the session only on
	''' a second press. Tab cycles hover candidates. The panel is regenerated after any control.
	''' </summary>
	Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
		Select Case e.Control
			Case ConsoleControlEnum.Enter
				e.Handled = True
				Me.lExitedByEnterKey = True
				Me.EndTransaction(TransactorResultEnum.Successful, "")

			Case ConsoleControlEnum.Escape
				e.Handled = True

				If Me.lIsTracking Then
					Me.lIsTracking = False
					Me.lActiveSelector = Me.lPickPointSelector
					Me.SetConsolePrompt(Me.lFirstPrompt)
				Else
					' Cancelling clears the entity selection, and in GripsSyncEntities mode the
					' grip selection too.
					If Me.CadPanel.SelectedEntityCount > 0 Then Me.CadPanel.DeselectEntities(False)
					If Me.SelectionMode = SelectionModeEnum.GripsSyncEntities Then Me.CadPanel.SelectedGrips.Clear()

					Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
				End If

			Case ConsoleControlEnum.Tab
				e.Handled = True

				If Me.singlePreviewSelection.Count > 0 Then
					' Wraps around: with 3 candidates, index 2 goes back to 0.
					If (Me.singlePreviewIndex + 1) < Me.singlePreviewSelection.Count Then
						Me.singlePreviewIndex += 1
					Else
						Me.singlePreviewIndex = 0
					End If
					Me.singlePreview = Me.singlePreviewSelection.Item(Me.singlePreviewIndex)
				End If

		End Select


		Me.CadPanel.Regen()

	End Sub
	Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
		If e.Button = Windows.Forms.MouseButtons.Left Then

			Me.lPickPointSelector.SyncronizeWithCursor()
			Me.lSelectionPreview.Clear()

			Dim faultedForFilter As Boolean

			' The flag passed is false only while tracking outside SingleEntity mode. Example:
			' idle gives true, tracking in Default gives false, and tracking in SingleEntity gives
			' true.
			Me.CadPanel.GetSelectionPreview(Me.lActiveSelector, Not (Me.lSelectionMode <> SelectionModeEnum.SingleEntity AndAlso Me.lIsTracking), Me.EntityFilter, Me.lSelectionPreview, faultedForFilter)

			If faultedForFilter Then Me.AppendStatusMessage("Some entities were filtered out.")

			If Me.lIsTracking Then
				Me.FinishTracking()
			Else
				If Me.lSelectionPreview.Count > 0 Then

					' A hover candidate, possibly chosen with Tab, replaces the hit list so only
					' that one entity is acted on.
					If Me.singlePreview IsNot Nothing Then
						Me.lSelectionPreview.Clear()
						Me.lSelectionPreview.Add(Me.singlePreview)
					End If

					If Me.SelectionMode = SelectionModeEnum.DrawAndPreview OrElse Me.SelectionMode = SelectionModeEnum.DrawOnly Then
						Me.lSelectionPreviewContext = SelectionContext.GetNewSelectionContext(Me.lPickPointSelector)

						Me.EndTransaction(TransactorResultEnum.Successful, "")

						Exit Sub

					ElseIf Me.SelectionMode = SelectionModeEnum.Boundaries OrElse Me.SelectionMode = SelectionModeEnum.BoundariesSelected OrElse Me.SelectionMode = SelectionModeEnum.BoundariesSelectedSingle Then
						For Each ent As eEntity In Me.lSelectionPreview
							Me.lSelectedBoundaries.AddRange(DirectCast(ent.EntityClass, IcBoundary).GetAllBoundaries(ent, SelectionContext.GetNewSelectionContext(Me.lPickPointSelector)))
						Next

						If (Me.lSelectionMode = SelectionModeEnum.BoundariesSelected OrElse Me.SelectionMode = SelectionModeEnum.BoundariesSelectedSingle) Then
							Dim c As Integer

							Do While c < Me.lSelectedBoundaries.Count
								' Keeps segments lying within the pick radius of the click point,
								' using the same in-place removal as FinishTracking.
								If BoundarySegment.Selects(Me.lSelectedBoundaries(c), Me.lPickPointSelector.PointWCS, Me.lPickPointSelector.RadiusWCS) Then
									c += 1
								Else
									Me.lSelectedBoundaries.RemoveAt(c)
								End If
							Loop
						End If

						If Me.SelectionMode = SelectionModeEnum.BoundariesSelectedSingle Then
							Me.EndTransaction(TransactorResultEnum.Successful, "")
							Exit Sub
						End If

					ElseIf System.Windows.Forms.Control.ModifierKeys = Keys.Shift Then
						Me.CadPanel.DeselectEntities(Me.lSelectionPreview, False)
					Else
						If lSelectionMode = SelectionModeEnum.SingleEntity Then
							Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectionContext(Me.lPickPointSelector), False, Nothing)
							Me.EndTransaction(TransactorResultEnum.Successful, "")
							Exit Sub
						Else
							Me.CadPanel.SelectEntities(Me.lSelectionPreview, False, SelectionContext.GetNewSelectionContext(Me.lPickPointSelector), False, Nothing)
						End If
					End If

				ElseIf Me.SelectorType = SelectorTypeEnum.Point Then
					Me.EndTransaction(TransactorResultEnum.Failed, "nothing selected at pick point.")
					Exit Sub

				Else
					' Starts tracking. Both box corners and both line points are set to the click,
					' so the shape starts with zero size, and MouseMove then drags the second
					' point.
					Dim loc As Vector2d = Me.CadPanel.FromPCS(e.X, e.Y)

					Vector2d.Assign(loc, Me.lWindowBoxSelector.CornerPoint0)
					Vector2d.Assign(loc, Me.lWindowBoxSelector.CornerPoint1)

					Vector2d.Assign(loc, Me.lCrossingLineSelector.Point0)
					Vector2d.Assign(loc, Me.lCrossingLineSelector.Point1)

					Me.lIsTracking = True
					Me.singlePreviewSelection.Clear()

					If Me.lSelectorType = SelectorTypeEnum.Box Then
						Me.lActiveSelector = Me.lWindowBoxSelector
						Me.lWindowBoxSelector.Angle = Me.CadPanel.ViewAngle
					Else
						Me.lActiveSelector = Me.lCrossingLineSelector
					End If

					Me.SetConsolePrompt(Me.lNextPrompt)

					Me.CadPanel.Refresh()
				End If

				Me.ResetStatus()

			End If

		ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
			' A right click ends the session like Enter, even in the middle of tracking.
			Me.lExitedByEnterKey = True
			Me.EndTransaction(TransactorResultEnum.Successful, "")
		End If

	End Sub
	Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)

		If Me.lIsTracking Then
			If Me.lActiveSelector Is Me.lWindowBoxSelector Then
				Vector2d.Assign(Me.CadPanel.FromPCS(e.X, e.Y), Me.lWindowBoxSelector.CornerPoint1)
				' While Ctrl is held alone, the box is turned to the drag direction plus the view
				' angle.
				If Control.ModifierKeys = Keys.Control Then Me.lWindowBoxSelector.Angle = (Vector2d.Angle(Me.lWindowBoxSelector.CornerPoint1 - Me.lWindowBoxSelector.CornerPoint0) + Me.CadPanel.ViewAngle)
			ElseIf Me.lActiveSelector Is Me.lCrossingLineSelector Then
				Vector2d.Assign(Me.CadPanel.FromPCS(e.X, e.Y), Me.lCrossingLineSelector.Point1)
			End If

		Else

			' When idle, the hover candidates are rebuilt from scratch on every move, so a stale
			' Tab choice never survives cursor motion.
			Me.singlePreviewSelection.Clear()
			Me.singlePreviewIndex = -1
			Me.singlePreview = Nothing

			If CadPanel.GetSelectionPreview(Me.CadPanel.CurrentEntityList, Me.CadPanel.CursorCP.LocationWCS, Me.CadPanel.CursorCP.PickZoneRadiusWCS, False, Me.EntityFilter, Me.singlePreviewSelection, False) Then
				Me.singlePreviewIndex = 0
				Me.singlePreview = Me.singlePreviewSelection.Item(0)
			End If
		End If

		Me.CadPanel.Refresh()

	End Sub
	Protected Overrides Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)
		' In down-and-drag mode, releasing the left button finishes the box or line just as a
		' second click would.
		If Me.CadPanel.DownAndDragMode AndAlso Me.lIsTracking AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
			'finish tracking

			Me.lPickPointSelector.SyncronizeWithCursor()
			Me.lSelectionPreview.Clear()

			Dim fltr As Boolean

			' Unlike MouseDown, this flag is true only in SingleEntity mode.
			Me.CadPanel.GetSelectionPreview(Me.lActiveSelector, Me.lSelectionMode = SelectionModeEnum.SingleEntity, Me.EntityFilter, Me.lSelectionPreview, fltr)

			If fltr Then
				Me.AppendStatusMessage("Some entities were filter out.")
			End If

			Me.FinishTracking()

			Me.ResetStatus()

		End If

	End Sub

#End Region

#Region "Workers"
	''' <summary>
	''' The first prompt depends on the selector type and on SingleEntity mode, and the next prompt
	''' depends on the type alone.
	''' </summary>
	Private Sub UpdatePrompts()
		If Me.lSelectorType = SelectorTypeEnum.Box Then
			If lSelectionMode = SelectionModeEnum.SingleEntity Then
				Me.lFirstPrompt = "Pick (single) entity or draw selection box: "
			Else
				Me.lFirstPrompt = "Pick entity or draw selection box: "
			End If
			Me.lNextPrompt = "Other corner of selection box: "
		Else
			If lSelectionMode = SelectionModeEnum.SingleEntity Then
				Me.lFirstPrompt = "Pick (single) entity or draw crossing line: "
			Else
				Me.lFirstPrompt = "Pick entity or draw crossing line: "
			End If
			Me.lNextPrompt = "Other point of crossing line: "
		End If
	End Sub
#End Region

End Class
