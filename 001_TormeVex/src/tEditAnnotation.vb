' Implements an edit command for annotation entities and the in-place editors it hosts.
' tEditAnnotation gathers the entities, either from the current selection or from a single pick
' with the selector. SetEditor then chooses one IcEditAnnotation class editor and gets an
' InternalAnnotationEditor from it. From that point the command's mouse, key, console and drawing
' events are passed to that editor. Ending always runs through tEditAnnotation.EndTransaction,
' which calls the editor's EndEdit before the entity list is cleared. SpellCheckArgs separately
' carries a piece of text, its entity and its bounds for spell checking.
Option Strict On

Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.SysMath1
Imports MainClassLibrary.SpellCheck

Imports TormeVex.ExceptionProcessor

''' <summary>
''' The edit command transactor. It owns the entity list and the editor's lifetime, and it ends the
''' transaction on behalf of the editor.
''' </summary>
Public Class tEditAnnotation
  Inherits tTransactorFree
  Implements ItCommand, ItEditor, ItEditorByDoubleClick

  ''' <summary>
  ''' Filled from the selection, from the selector callback, or in advance by SetEditingEntity. It
  ''' is cleared in EndTransaction only after the editor has finished with it.
  ''' </summary>
  Private lEditingEntities As New List(Of eEntity)

  ''' <summary>
  ''' Stays Nothing until SetEditor succeeds. Most of the forwarding handlers below call it without
  ''' a check, so they rely on an editor being active.
  ''' </summary>
  Private lInternalEditor As InternalAnnotationEditor
  ''' <summary>
  ''' True when the entities were picked through the selector during this command. EndTransaction
  ''' then deselects them even if the result is not Successful.
  ''' </summary>
  Private hasPostSelected As Boolean

  ''' <summary>
  ''' Set from outside through MouseDoubleClickArgs and handed to the editor when it opens. It is
  ''' reset in EndTransaction.
  ''' </summary>
  Private lMouseDoubleClickArgs As MouseEventArgs
  ''' <summary>
  ''' Set by the double-click event so the double click is handled only after the following MouseUp
  ''' has reached the editor.
  ''' </summary>
  Private queueDoubleClick As Boolean


  Public ReadOnly Property EditingEntities As ReadOnlyList(Of eEntity)
    Get
      Return lEditingEntities.ReadOnlyList
    End Get
  End Property

  Public ReadOnly Property InternalEditor As InternalAnnotationEditor
    Get
      Return lInternalEditor
    End Get
  End Property

  Public WriteOnly Property MouseDoubleClickArgs As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
    Set(value As MouseEventArgs)
      lMouseDoubleClickArgs = value
    End Set
  End Property

  Public Overrides ReadOnly Property SuppressGuidelines As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    hasPostSelected = False

    ' Removes locked or non-annotation entities from the current selection, so only editable
    ' entities can seed the list.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)

    ' With nothing selected and nothing preloaded, the command suspends and runs the selector in
    ' single-entity mode. The selector reports back through Selector_TransactionEnded.
    If CadPanel.SelectedEntityCount = 0 AndAlso lEditingEntities.Count = 0 Then
      Suspend()
      With CadPanel.Selector
        .EntityFilter = AddressOf FilterEntities
        .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      End With
    Else
      ' A list preloaded by SetEditingEntity takes priority over the current selection.
      If CadPanel.SelectedEntityCount > 0 AndAlso lEditingEntities.Count = 0 Then
        lEditingEntities.AddRange(CadPanel.SelectedEntities)
      End If
      SetEditor()
    End If
  End Sub

  Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
    lInternalEditor.CadPanelConsole_CommandIssued(sender, e)
  End Sub

  Protected Overrides Sub CadPanelConsole_ProcessingMessage(sender As Object, e As ConsoleMessageEventArgs)
    lInternalEditor.CadPanelConsole_ProcessingMessage(sender, e)
  End Sub

  Protected Overrides Sub CadPanel_FlushAllTransactors(sender As Object, e As EventArgs)
    ' Before an editor exists, the base class handles flushing. Afterwards the editor ends the
    ' edit itself, which by default means a Successful end.
    If lInternalEditor Is Nothing Then
      MyBase.CadPanel_FlushAllTransactors(sender, e)
    Else
      lInternalEditor.CadPanel_FlushAllTransactors(sender, e)
    End If

  End Sub

  Protected Overrides Sub CadPanel_MouseDoubleClick(sender As Object, e As MouseEventArgs)
    queueDoubleClick = True
  End Sub

  ''' <summary>
  ''' Runs from CadPanel_MouseUp, so the editor always sees the release before the double click.
  ''' </summary>
  Private Overloads Sub CadPanel_MouseDoubleClick(e As MouseEventArgs)
    queueDoubleClick = False
    lInternalEditor.CadPanel_MouseDoubleClick(e)
  End Sub

  Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
    lInternalEditor.CadPanel_MouseDown(sender, e)
  End Sub

  Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)
    lInternalEditor.CadPanel_MouseMove(sender, e)
  End Sub

  Protected Overrides Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)
    lInternalEditor.CadPanel_MouseUp(sender, e)
    ' Delivers a double click that was queued during this press.
    If queueDoubleClick Then CadPanel_MouseDoubleClick(e)
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseDown(sender As Object, e As BeforeMouseEventArgs)
    ' The editor sees the event before the base transactor does.
    lInternalEditor.CadPanel_BeforeMouseDown(sender, e)
    MyBase.CadPanel_BeforeMouseDown(sender, e)
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseWheel(sender As Object, e As BeforeMouseEventArgs)
    lInternalEditor.CadPanel_BeforeMouseWheel(sender, e)
    MyBase.CadPanel_BeforeMouseWheel(sender, e)
  End Sub

  Protected Friend Overrides Sub DrawTemp(g As Graphics)
    If lInternalEditor IsNot Nothing Then lInternalEditor.DrawTemp(g)
  End Sub

  Public Function EditorProcessKeyDown(m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
    Return lInternalEditor.EditorProcessKeyDown(m)
  End Function

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    ' A second EndTransaction call is tolerated only during a flush. Otherwise it throws when a
    ' debugger is attached, or writes a dump message with the stack trace.
    If Not IsPending AndAlso Not CadPanel.IsFlushingAllTransactors Then
      If Debugger.IsAttached Then
        Throw New Exception("Attempt to run 'EndTransaction' method for transactor " & _
                             "that is not pending is not valid.")
      Else
        TryWriteDumpMsg("EndTransaction error", _
                        "Redundant call to EndTransaction method. " & _
                        ControlChars.Lf & _
                        "Transactor: " & Name & _
                        ControlChars.Lf & _
                        "Stack trace: " & _
                        ControlChars.Lf & System.Environment.StackTrace)

      End If
    End If
    Suspend()

    ' EndEdit must run before lEditingEntities is cleared, because the editor iterates
    ' EditingEntities to write text back and close each entity.
    If lInternalEditor IsNot Nothing Then
      lInternalEditor.EndEdit(result)
      lInternalEditor = Nothing
    End If

    ' Entities picked by this command are deselected on every result. A selection that existed
    ' beforehand is deselected only on success.
    If hasPostSelected OrElse result = TransactorResultEnum.Successful Then
      CadPanel.DeselectEntities(False)
    End If

    lEditingEntities.Clear()
    lMouseDoubleClickArgs = Nothing

    MyBase.EndTransaction(result, returnMessage)
  End Sub

  ''' <summary>
  ''' Accepts an entity only if it is unlocked and its entity class implements IcEditAnnotation.
  ''' This keeps the DirectCast in SetEditor valid.
  ''' </summary>
  Private Function FilterEntities(e As eEntity) As Boolean
    If e.IsLocked OrElse _
      Not GetType(IcEditAnnotation).IsAssignableFrom(e.EntityClass.GetType) Then Return False

    Return True
  End Function

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "EditAnnotation")
    StatusMessage = "Edit annotations, expressions, a table, or a chart: "
  End Sub

  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    Dim s As tSelector = DirectCast(e.Transactor, tSelector)

    ' An empty selection after the pick ends the command as Failed.
    If CadPanel.SelectedEntityCount = 0 Then
      hasPostSelected = False
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      'Resume not finishing previous transaction
      [Resume](False, False)
      hasPostSelected = True

      ' Clears the selector's prompt before the editor takes over the console.
      SetConsolePrompt("")
      lEditingEntities.AddRange(CadPanel.SelectedEntities)
      SetEditor()
    End If
  End Sub

  ''' <summary>
  ''' The first entity picks the editor. Further entities of the same class are accepted only if
  ''' that editor allows multiple edits. Mixed classes are accepted only when the first and the
  ''' current entity are both IeAnnotation, and then the eText class editor is used. For example, a
  ''' text plus a leader with text is edited by the eText editor. With an empty list no editor is
  ''' found and the command fails with an empty message.
  ''' </summary>
  Private Sub SetEditor()
    Dim e As eEntity
    Dim errMsg As String = ""
    Dim baseEditor As IcEditAnnotation = Nothing,
        newEditor As IcEditAnnotation = Nothing,
        textEnabled As Boolean = False

    For i As Integer = 0 To lEditingEntities.Count - 1
      e = lEditingEntities(i)
      baseEditor = DirectCast(e.EntityClass, IcEditAnnotation)
      If newEditor Is Nothing Then
        If GetType(eLeader).IsAssignableFrom(e.GetType) AndAlso _
          Not DirectCast(e, eLeader).HasText Then
          errMsg = "Selected leader has no text."
          newEditor = Nothing
          Exit For
        End If
        newEditor = baseEditor
        textEnabled = GetType(IeAnnotation).IsAssignableFrom(e.GetType)
      Else
        If newEditor Is baseEditor Then
          If newEditor.CanEditMultiple Then
            Continue For
          Else
            errMsg = "Only one entity of type '" & baseEditor.Name & "' can be edited at a time."
            newEditor = Nothing
            Exit For
          End If
        ElseIf textEnabled AndAlso GetType(IeAnnotation).IsAssignableFrom(e.GetType) Then
          newEditor = DirectCast(CadPanel.GetEntityClass(GetType(eText.cText)), IcEditAnnotation)
        Else
          errMsg = "An entity of type '" & newEditor.Name & "' cannot be edited simultaneously with an entity of type '" &
                   baseEditor.Name & "'."
          newEditor = Nothing
          Exit For
        End If
      End If
    Next
    If newEditor Is Nothing Then
      EndTransaction(TransactorResultEnum.Failed, errMsg)
      Exit Sub
    End If

    ' Drawing is held off while the editor is created. The previous SuppressDraw state is restored
    ' afterwards, and the view is regenerated only if drawing was not already suppressed by the
    ' caller.
    Dim hold As Boolean = CadPanel.SuppressDraw
    If Not hold Then CadPanel.SuppressDraw = True

    ' The chosen class editor builds the concrete InternalAnnotationEditor over the read-only
    ' entity list.
    lInternalEditor = newEditor.GetInternalAnnotationEditor(lEditingEntities.ReadOnlyList, Me)
    lInternalEditor.BeginEdit()

    ResetStatus()
    CadPanel.SuppressDraw = hold
    If Not hold Then CadPanel.Regen()
  End Sub

  ''' <summary>
  ''' Preloads one entity so that BeginTransaction skips both the selection and the selector and
  ''' goes straight to SetEditor.
  ''' </summary>
  Public Sub SetEditingEntity(e As eEntity)
    lEditingEntities.Clear()
    lEditingEntities.Add(e, False)
  End Sub

#Region "ItCommand implementation"

  Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 1
    End Get
  End Property

  ''' <summary>
  ''' The command names the console accepts: the full name and the short alias "ed".
  ''' </summary>
  Private lCommands() As String = {"EditAnnotation", "ed"}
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
      ' EnabledChanged is raised on every assignment, even when the value does not change.
      lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_EditText
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Edit annotation entities"
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Base for the per-class editors. The default handlers do nothing, apart from ending the
  ''' transaction on Enter, Escape or a flush. Subclasses override only the events they need.
  ''' </summary>
  Public MustInherit Class InternalAnnotationEditor

    Protected lCadPanel As CadPanel
    Protected handleNextCharMsg As Boolean
    Protected mouseButtonsPressed As MouseButtons

    Protected tEditAnnotation As tEditAnnotation

    Protected Friend MustOverride Sub BeginEdit()
    Protected Friend MustOverride Sub EndEdit(result As TransactorResultEnum)

    Public ReadOnly Property CadPanel As CadPanel
      Get
        Return lCadPanel
      End Get
    End Property

    ''' <summary>
    ''' Reads the owner's pending double-click arguments, so an editor can use the position of the
    ''' click that started it.
    ''' </summary>
    Public ReadOnly Property MouseDoubleClickArgs As MouseEventArgs
      Get
        Return tEditAnnotation.lMouseDoubleClickArgs
      End Get
    End Property

    Public Overridable Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
      Select Case e.Control

        Case ConsoleControlEnum.Enter

          ' An empty Enter commits the edit. Any other typed text is reported as unrecognized and
          ' does not end the edit.
          If e.Response = "" Then
            NotifyTransactionEnded(TransactorResultEnum.Successful, "successful.")
          Else
            ' The error is appended to the status message and shown through ResetStatus. The field
            ' is then restored directly, so the next status reset shows the original prompt again.
            Dim m As String = tEditAnnotation.lStatusMessage

            tEditAnnotation.StatusMessage =
              m & " sorry, the command '" & e.Response & "' is not recognized in the current context."
            tEditAnnotation.ResetStatus()
            tEditAnnotation.lStatusMessage = m
          End If

        Case ConsoleControlEnum.Escape

          ' Escape from the console ends the edit as Successful, not Canceled.
          NotifyTransactionEnded(TransactorResultEnum.Successful, "successful.")

      End Select
    End Sub

    Public Overridable Sub CadPanelConsole_ProcessingMessage(sender As Object, e As ConsoleMessageEventArgs)
    End Sub

    Public Overridable Sub CadPanel_BeforeMouseDown(sender As Object, e As BeforeMouseEventArgs)
    End Sub

    Public Overridable Sub CadPanel_BeforeMouseWheel(sender As Object, e As BeforeMouseEventArgs)
    End Sub

    Public Overridable Sub CadPanel_FlushAllTransactors(sender As Object, e As EventArgs)
      NotifyTransactionEnded(TransactorResultEnum.Successful, "")
    End Sub

    Public Overridable Sub CadPanel_MouseDoubleClick(e As MouseEventArgs)
    End Sub

    Public Overridable Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
    End Sub

    Public Overridable Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)
    End Sub

    Public Overridable Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)
    End Sub

    Public Overridable Sub DrawTemp(g As Graphics)
    End Sub

    Public Overridable Function EditorProcessKeyDown(m As Message) As Boolean
      Return False
    End Function

    Public Sub New(t As tEditAnnotation)
      tEditAnnotation = t
      lCadPanel = tEditAnnotation.CadPanel
    End Sub

    ''' <summary>
    ''' The owner's EndTransaction calls back into EndEdit on this editor, so subclasses must not
    ''' end the edit a second time themselves.
    ''' </summary>
    Protected Sub NotifyTransactionEnded(result As TransactorResultEnum, returnMessage As String)
      tEditAnnotation.EndTransaction(result, returnMessage)
    End Sub

  End Class


End Class

#Region "InternalAnnotationEditorText"

''' <summary>
''' An in-place text editor for one or more IeAnnotation entities. It shows an
''' AnnotationEditorControl and can resize the text width by dragging.
''' </summary>
Public Class InternalAnnotationEditorText
  Inherits tEditAnnotation.InternalAnnotationEditor

  Private baseEnt As IeAnnotation
  Private drawTempArgs As DrawArgs
  Protected editor As AnnotationEditorControl
  ''' <summary>
  ''' Minimum text width in world units: the style's font height times the annotation scale. A drag
  ''' cannot make the width smaller than this.
  ''' </summary>
  Private fontHeightWCS As Double
  Private isStretching As Boolean

  ''' <summary>
  ''' An extra eText that is added to the entity list in EndEdit only when it has text and is valid.
  ''' </summary>
  Friend pendingEnt As eText

  Private stretchingBasePoint As Point
  Private stretchingBaseWidth As Double


  ''' <summary>
  ''' Every Open here is paired with a Close in EndEdit. Every editing entity must be IeAnnotation
  ''' or the cast fails.
  ''' </summary>
  Protected Friend Overrides Sub BeginEdit()
    lCadPanel.CurrentEntityList.Open()
    drawTempArgs = New DrawArgs(CadPanel.CurrentEntityList, Nothing,
           CadPanel, CadPanel, DrawContextEnum.Normal,
           CadPanel.DisplayAlternateColors, CadPanel.BackColor)

    Dim e As IeAnnotation = Nothing

    ' The first entity supplies the style, the width and the anchor for the editor control. All
    ' other entities follow its edits.
    baseEnt = DirectCast(tEditAnnotation.EditingEntities(0), IeAnnotation)
    fontHeightWCS = baseEnt.TextStyle.FontHeight * baseEnt.EntityList.AnnotationScale

    For Each e In tEditAnnotation.EditingEntities
      e.Open()
    Next

    If tEditAnnotation.EditingEntities.Count > 1 Then
      tEditAnnotation.StatusMessage = "Edit annotations: "
    Else
      tEditAnnotation.StatusMessage = "Edit annotation: "
    End If

    ' Passing the double-click arguments lets the control open at the clicked position.
    ShowEditor(MouseDoubleClickArgs)
  End Sub

  Public Overrides Sub DrawTemp(g As Graphics)
    If drawTempArgs IsNot Nothing Then
      drawTempArgs.Graphics = g
      For Each e As IeAnnotation In tEditAnnotation.EditingEntities
        ' Only entities with Handle 0 are drawn here. Each one is drawn first normally and then
        ' again with the highlight and selected context on top.
        If e.Handle = 0 Then
          drawTempArgs.Context = DrawContextEnum.Normal
          eEntity.Draw(e, drawTempArgs)
          drawTempArgs.Context = DrawContextEnum.Highlight Or DrawContextEnum.Selected
          eEntity.Draw(e, drawTempArgs)
        End If
      Next
    End If
    MyBase.DrawTemp(g)
  End Sub

  Public Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
    ' Any press on the panel outside the editor control commits the edit.
    NotifyTransactionEnded(TransactorResultEnum.Successful, "successful.")
  End Sub

  Public Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)
    If isStretching Then
      Dim p1 As Point = Cursor.Position, newWidth As Double

      For Each ent As IeAnnotation In tEditAnnotation.EditingEntities
        ' The width follows the horizontal cursor offset, converted with FromPCS, and depends on
        ' the alignment. For example, with a base width of 10 and a cursor offset that converts to
        ' 2: right alignment gives 8 when moving right (dragging left widens it), center alignment
        ' gives 14 because both sides grow, and left alignment gives 12.
        If ent.HorizontalAlignment = HorizontalAlignmentEnum.Right Then
          newWidth = lCadPanel.FromPCS(stretchingBasePoint.X - p1.X) + stretchingBaseWidth
          ' Widths at or below fontHeightWCS are ignored, and unchanged widths are not reassigned.
          If newWidth > fontHeightWCS AndAlso ent.TextWidth <> newWidth Then ent.TextWidth = newWidth
        ElseIf ent.HorizontalAlignment = HorizontalAlignmentEnum.Center Then
          newWidth = 2 * lCadPanel.FromPCS(p1.X - stretchingBasePoint.X) + stretchingBaseWidth
          If newWidth > fontHeightWCS AndAlso ent.TextWidth <> newWidth Then ent.TextWidth = newWidth
        Else
          newWidth = lCadPanel.FromPCS(p1.X - stretchingBasePoint.X) + stretchingBaseWidth
          If newWidth > fontHeightWCS AndAlso ent.TextWidth <> newWidth Then ent.TextWidth = newWidth
        End If
      Next
      lCadPanel.Regen()
    Else
      MyBase.CadPanel_MouseMove(sender, e)
    End If
  End Sub

  Public Overrides Sub CadPanel_MouseUp(sender As Object, e As MouseEventArgs)
    If isStretching Then
      lCadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Default)
      lCadPanel.Cursor = Cursors.Default
      lCadPanel.Capture = False
      isStretching = False
      ' When the drag ends, the cursor and mouse capture are restored and a fresh editor control
      ' is shown without double-click arguments.
      ShowEditor(Nothing)
    Else
      MyBase.CadPanel_MouseUp(sender, e)
    End If
  End Sub

  Public Overrides Function EditorProcessKeyDown(m As Message) As Boolean
    Dim key As Keys = CType(CInt(m.WParam), Keys)

    ' Escape in the control cancels, so the text is not written back. Ctrl+Enter commits.
    ' Returning True marks the key as handled.
    If key = Keys.Escape Then
      NotifyTransactionEnded(TransactorResultEnum.Canceled, "canceled.")
      Return True
    ElseIf key = Keys.Enter AndAlso My.Computer.Keyboard.CtrlKeyDown Then
      NotifyTransactionEnded(TransactorResultEnum.Successful, "successful.")
      Return True
    End If

    Return False
  End Function

  Private Sub editor_InitStretch(sender As Object, e As EventArgs)
    KillEditor()
    ' The drag is measured from this cursor position and from the first entity's current width.
    ' The editor control is closed while dragging.
    stretchingBasePoint = Cursor.Position
    stretchingBaseWidth = baseEnt.TextWidth
    lCadPanel.Capture = True
    isStretching = True
    lCadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.SizeWE)
  End Sub

  Protected Friend Overrides Sub EndEdit(result As TransactorResultEnum)
    drawTempArgs = Nothing

    For Each e As IeAnnotation In tEditAnnotation.EditingEntities
      ' Unless the edit is canceled, every entity receives the same text from the control. This
      ' must happen before KillEditor disposes the control.
      If result <> TransactorResultEnum.Canceled AndAlso editor IsNot Nothing Then e.Text = editor.TextBoxText
      e.Close()
    Next

    KillEditor()
    fontHeightWCS = 0
    baseEnt = Nothing
    If pendingEnt IsNot Nothing AndAlso pendingEnt.Text <> "" AndAlso pendingEnt.IsValid Then
      lCadPanel.CurrentEntityList.Add(pendingEnt)
    End If
    pendingEnt = Nothing
    ' Pairs with the Open in BeginEdit, after pendingEnt has had its chance to be added.
    lCadPanel.CurrentEntityList.Close()
  End Sub

  Private Sub KillEditor()
    If editor IsNot Nothing AndAlso editor.IsShowing Then
      ' Stores the control's current render mode as the panel's plain-text preference before the
      ' control is disposed.
      CadPanel.RenderTextPlainUI = (DirectCast(editor.textBox, TextRendererMultilineControl).RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars)
      RemoveHandler editor.InitStretch, AddressOf editor_InitStretch
      editor.Dispose()
      editor = Nothing
    End If
  End Sub

  Public Sub New(t As tEditAnnotation)
    MyBase.New(t)
  End Sub

  Private Sub ShowEditor(mouseDblClickArgs As MouseEventArgs)
    ' A new control is created every time the editor is shown. The stretch handler is attached
    ' after Show and removed in KillEditor.
    editor = New AnnotationEditorControl()
    editor.Name = "AnnotationEditor"
    editor.Show(lCadPanel, tEditAnnotation, baseEnt, True, mouseDblClickArgs)
    AddHandler editor.InitStretch, AddressOf editor_InitStretch
  End Sub
End Class

#End Region

#Region "SpellCheckArgs"

''' <summary>
''' An immutable bundle describing one piece of text to spell-check: the text, its entity, an
''' optional sub-item, its bounds and optional character ranges. Only Replace changes it.
''' </summary>
Public Class SpellCheckArgs

  Private lBounds As IBox
  Private lCheckCharRanges() As CharacterRange
  Private lEntity As IeEntity
  Private lSubItem As Object
  Private lText As String

  ''' <summary>
  ''' Bounds of text or subitem.
  ''' </summary>
  Public ReadOnly Property Bounds As IBox
    Get
      Return lBounds
    End Get
  End Property

  Public ReadOnly Property CheckCharRanges As CharacterRange()
    Get
      If lCheckCharRanges Is Nothing Then Return Nothing
      ' Returns a copy, so callers cannot change the stored ranges. It returns Nothing when no
      ' ranges were given, which HasCharRanges also reports.
      Return CType(lCheckCharRanges.Clone, CharacterRange())
    End Get
  End Property

  Public ReadOnly Property Entity As IeEntity
    Get
      Return lEntity
    End Get
  End Property

  Public ReadOnly Property HasCharRanges As Boolean
    Get
      Return lCheckCharRanges IsNot Nothing
    End Get
  End Property

  Public ReadOnly Property SubItem As Object
    Get
      Return lSubItem
    End Get
  End Property

  Public ReadOnly Property Text As String
    Get
      Return lText
    End Get
  End Property

  Public Sub New(text As String, e As IeEntity, subItem As Object,
                 bounds As IBox, checkCharRanges() As CharacterRange)
    lText = text
    lEntity = e
    lSubItem = subItem
    lBounds = bounds
    lCheckCharRanges = checkCharRanges
  End Sub

  Public Sub Replace(w As SpellCheck.Word, replaceWith As String)
    ' Only the stored text is replaced. The entity itself is not changed here.
    lText = SpellCheck.SpellChecker.Replace(lText, w, replaceWith)
  End Sub

End Class

#End Region
