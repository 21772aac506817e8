' Models a table as both an expression and a small expression system of its own. Its name can be
' bound to a global symbol, and its columns and cells are evaluated against symbols local to the
' table. Edits happen between opening and closing the table: the name can only change while it is
' open. Close turns a valid name into an assigning symbol, tells the parent system the table is
' outdated, and may start evaluation there. Evaluate walks the outdated rows one at a time and
' evaluates each row's outdated cells. It uses a running evaluation stamp to skip cells already
' handled, and restarts the pass when a re-evaluation is requested or offset dependencies are
' pending. EvaluatingRowIndex is what lets colon ranges such as a:b pick values out of the current
' row.
Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary.MathExpressions
Namespace MathExpressions

    Partial Public Class Table
        Implements IAssigningExpression
        Implements IDependentOnSymbol
        Implements IExpression
        Implements IExpressionSystem
        Implements Table.ITableItem

#Region "Interface"

        '**************************************************************************************************
        '* Events
        '**************************************************************************************************
        Public Event Closed As EventHandler
        ''' <summary>
        ''' Close raises Closing before it changes any state. It raises Closed as its very last
        ''' step, after any automatic evaluation by the parent expression system.
        ''' </summary>
        Public Event Closing As EventHandler
        Public Event ColumnsAddedOrRemoved As EventHandler
        ''' <summary>
        ''' Evaluate raises this only after every pass has finished, the state is AllEvaluated, and
        ''' the stamps have been written back to the evaluated cells.
        ''' </summary>
        Public Event EvaluationChanged As EventHandler Implements IAssigningExpression.EvaluationChanged
        Public Event NameChanged As EventHandler
        Public Event RenderModeChanged As EventHandler Implements IExpression.RenderModeChanged
        Public Event RowsAddedOrRemoved As EventHandler
        Public Event Sorted As EventHandler
        '**************************************************************************************************
        '* Shared Properties
        '**************************************************************************************************
        Private Shared nextHandle As Long = 1 '          Iterated and used to assign Handle values.
        Private Shared directionKeys As Keys() = {Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Home, Keys.End, Keys.Next, Keys.Prior}
        Private Shared randomIDGenerator As New Random
        '**************************************************************************************************

#End Region 'Interface


#Region "Size - Tables"

        Private atomPrefixComment As AtomComment
        Private atomSuffixComment As AtomComment
        Private lAtomSymbol As AtomSymbol
        Protected lColumns As List(Of Column)
        ''' <summary>
        ''' Maps a column name to a list of columns. Columns(key) and GetColumnRange only ever read
        ''' entry 0 of that list, so when several columns share a name, the first one listed is the
        ''' one used.
        ''' </summary>
        Private columnsRegistry As Dictionary(Of String, UniqueList(Of Column))
        Private contourColorsUpdated As Boolean
        Private lContourGradient As ContourGradient
        ''' <summary>
        ''' Evaluate returns at once when this is AllEvaluated. When it is NoneEvaluated, every row
        ''' is walked; in any other state only outdatedRows is walked.
        ''' </summary>
        Protected lEvaluationState As RowEvaluationStateEnum
        ''' <summary>
        ''' Holds -1 whenever no row is being evaluated. EvaluateColonOperation refuses to work at
        ''' -1.
        ''' </summary>
        Private lEvaluatingRowIndex As Int32
        ''' <summary>
        ''' Cleared at the start of Evaluate. At the end of Evaluate, each cell in it receives the
        ''' final evaluationStamp.
        ''' </summary>
        Private evaluatedCells As List(Of Cell)
        ''' <summary>
        ''' EvaluatingCell reports the top of this stack, or Nothing when the stack is empty.
        ''' </summary>
        Private evaluatingCells As Stack(Of Cell)
        ''' <summary>
        ''' Advanced once per Evaluate call and once more after the offset-dependency pass. It wraps
        ''' back to 1 at Long.MaxValue so it never overflows. A cell whose stamp equals the current
        ''' value is skipped.
        ''' </summary>
        Private evaluationStamp As Long
        ''' <summary>
        ''' Expressions hosted by the table. Evaluate switches the math expressions among them into
        ''' row-independent evaluation before the passes and resets them afterwards.
        ''' </summary>
        Private expressions As List(Of IExpression)
        Protected lExpressionSystem As ExpressionSystem
        ''' <summary>
        ''' When this is None or ReadOnly, Close still builds the name atom but does not bind it to
        ''' a symbol definition.
        ''' </summary>
        Private lExpressionSystemMemberType As ExpressionSystemMemberTypeEnum
        Private functionArgSymbolDefinitions As Dictionary(Of String, SymbolDefinition)
        Private lHandle As Long
        Private ignoreSymbolChanged As Boolean
        Private Const illegalSymbolChars As String = ". ()[]+-*/^=?><,;:&"
        Protected lInputStringTableName As String
        ''' <summary>
        ''' Re-entry guard. A call to Evaluate while this is True is reported as a circular
        ''' reference.
        ''' </summary>
        Private lIsEvaluating As Boolean
        ''' <summary>
        ''' True only while the offset dependency manager is being notified inside Evaluate.
        ''' </summary>
        Private lIsEvaluatingInternalDependencies As Boolean
        Private isImportingData As Boolean
        Private isMatching As Boolean
        ''' <summary>
        ''' The name can only be set while this is True, and Evaluate refuses to run while it is
        ''' True.
        ''' </summary>
        Private lIsOpen As Boolean
        ''' <summary>
        ''' Reset at the start of every pass. If it becomes True after a cell is evaluated, Evaluate
        ''' jumps back and starts the pass over.
        ''' </summary>
        Private isReEvalReqd As Boolean
        Private isRemovingSymbolDependencies As Boolean
        ''' <summary>
        ''' Cleared by ClearParsedData. Close only creates the name atom when this is True.
        ''' </summary>
        Private lIsTableNameValid As Boolean
        Private lLayoutFast As Boolean
        Private maxLengthText As String
        Private maxTextLength As Integer
        Private maxLogNumber As Double
        Private minLogNumber As Double
        ''' <summary>
        ''' When this is not Nothing, Evaluate runs one extra pass after notifying it.
        ''' </summary>
        Private offsetDependencyManager As DependencyInternalCellManager
        ''' <summary>
        ''' The rows walked when the state is not NoneEvaluated. It is emptied after each pass.
        ''' </summary>
        Private outdatedRows As List(Of Row)
        Protected lRows As List(Of Row)
        ''' <summary>
        ''' Maps a global symbol name to the columns watching it. Each list is created the first
        ''' time a column registers for that name.
        ''' </summary>
        Private symbolAssignmentTypeWatchers As Dictionary(Of String, UniqueList(Of Column))
        Private symbolsGlobal As Dictionary(Of String, SymbolDefinition)
        Private symbolsHostedAssigningExpressions As Dictionary(Of SymbolDefinition, IAssigningExpression)
        ''' <summary>
        ''' Maps a local symbol to the columns that override its hosted assignment. Adding an entry
        ''' resets that symbol's global binding.
        ''' </summary>
        Private symbolsHostedAssignmentOverridden As Dictionary(Of SymbolDefinition, UniqueList(Of Column))
        ''' <summary>
        ''' Keyed by symbol name and filled on demand by GetSymbolDefinition. Resetting
        ''' EvaluatingRowIndex to -1 clears evaluatedRowIndex on every entry.
        ''' </summary>
        Private symbolsLocal As Dictionary(Of String, tblSymbolDefinition)
        Private lSymbolName As String
        ''' <summary>
        ''' Exposed to callers as SymbolsInvoked.
        ''' </summary>
        Private symbolsWatchingParsingExpressions As List(Of SymbolDefinition)
        Private symbolTrash As UniqueList(Of SymbolDefinition)
        Private lTrackUndo As Boolean
        ''' <summary>
        ''' Holds an instance only while lTrackUndo is True; otherwise it is Nothing.
        ''' </summary>
        Private lUndoArgs As UndoArgsClass
        Protected lValidationLog As String
        Private clipBounds As RectangleF
        Private lFontFamily As FontFamily
        Private lFontSize As Single
        Private gridlinesCol As List(Of LineF)
        Private gridlinesRows As List(Of LineF)
        Private lHasFloatingHeader As Boolean
        Private lHeaderAscent As Single
        Private lHeaderBounds As RectangleF
        Private lHeaderSeparatorBounds As RectangleF
        Private lHeaderBoundsFloating As RectangleF
        Private lHeaderSeparatorBoundsFloating As RectangleF
        ''' <summary>
        ''' Raised while ClearParsedData and Close tear down or rebuild state, and lowered again at
        ''' the end of each.
        ''' </summary>
        Private ignoreLayoutRequest As Boolean
        Private lInputStringAscent As Single
        Private lInputStringBounds As RectangleF
        Private isLayingOutOrDrawing As Boolean
        Private isLayoutUpdated As Boolean
        Private lIsUserEditing As Boolean
        Private lNumberFormat As String
        Private paddingH As Single
        Private paddingV As Single
        Private Const padFactorH As Single = 0.3F
        Private Const padFactorV As Single = 0.3F
        Private pen As Pen
        Private lRenderArrayCompact As Boolean
        Private lRenderTextMode As RenderTextModeEnum
        Private lSize As SizeF
        Private lTableBounds As RectangleF
        Friend Shared stringFormat As StringFormat
        Private clipID As Int32
        Private lActiveItem As ITableItem
        Private lDragColumnDestinationIndex As Int32
        Private lHotItem As ITableItem
        Private ignoreSelectionChanged As Boolean
        Private ignoreSelectionRequest As Boolean
        Private lSelectedCellRanges As CellRangeSelection
        Private lSelectedColumnRanges As ColumnRangeSelection
        Private lSelectionDescriptor As SelectionDescriptorEnum
        Private lSelectionNub As Nub
        Private lTempSelectedCellRange As CellRange
        Private lTempSelectedColumnRange As ColumnRange

#Region "Shared Properties"


#End Region 'Shared Properties

#Region "Properties"

        ''' <summary>
        ''' A table never evaluates automatically. Reading this always gives False and any
        ''' assignment throws, which matches IExpressionSystem_Evaluate also throwing.
        ''' </summary>
        Private Property AutoEvaluate As Boolean Implements IMathExpressionSystem.AutoEvaluate
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
                Throw New NotImplementedException("The AutoEvaluate property of a table cannot be changed.")
            End Set
        End Property

        Friend ReadOnly Property AtomSymbol As AtomSymbol
            Get
                Return lAtomSymbol
            End Get
        End Property

        ''' <summary>
        ''' Indexing is zero-based, row first and then column: (2, 3) is the fourth cell of the
        ''' third row. Indices out of range throw from the underlying lists.
        ''' </summary>
        Default Public ReadOnly Property Cells(ByVal indices As RowColumnPair) As Cell
            Get
                Return lRows(indices.RowIndex).lCells(indices.ColumnIndex)
            End Get
        End Property

        Default Public ReadOnly Property Cells(ByVal rowIndex As Int32, ByVal columnIndex As Int32) As Cell
            Get
                Return lRows(rowIndex).lCells(columnIndex)
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Int32
            Get
                Return lColumns.Count
            End Get
        End Property

        Public ReadOnly Property Columns As ReadOnlyList(Of Column)
            Get
                Return lColumns.ReadOnlyList
            End Get
        End Property

        Public ReadOnly Property Columns(ByVal index As Int32) As Column
            Get
                Return lColumns(index)
            End Get
        End Property

        '* A dictionary of column names, with the column object being 
        '* the value with that name.
        Public ReadOnly Property Columns(ByVal key As String) As Column
            Get
                ' An unknown name returns Nothing rather than throwing. Compare GetColumnRange,
                ' which indexes the registry directly.
                If columnsRegistry.ContainsKey(key) Then
                    Return columnsRegistry.Item(key)(0)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property ContourGradient As ContourGradient
            Get
                Return lContourGradient
            End Get
        End Property

        Public ReadOnly Property EvaluatingCell As Cell
            Get
                ' Peek returns the most recently pushed cell without removing it.
                If evaluatingCells.Count = 0 Then
                    Return Nothing
                Else
                    Return evaluatingCells.Peek
                End If
            End Get
        End Property

        ''' <summary>
        ''' Only Evaluate sets this. It holds the row's index while that row's cells are evaluated,
        ''' and -1 once each pass ends.
        ''' </summary>
        Public Property EvaluatingRowIndex As Int32
            Private Set(ByVal rowIndex As Int32)
                Dim sd As tblSymbolDefinition

                lEvaluatingRowIndex = rowIndex
                ' Resetting to -1 also sets evaluatedRowIndex to -1 on every local symbol, so none
                ' of them still records a row from the pass that just finished.
                If rowIndex = -1 Then
                    For Each sd In symbolsLocal.Values
                        sd.evaluatedRowIndex = -1
                    Next
                End If
            End Set
            Get
                Return lEvaluatingRowIndex
            End Get
        End Property

        Public ReadOnly Property EvaluationState As RowEvaluationStateEnum
            Get
                Return lEvaluationState
            End Get
        End Property

        Public ReadOnly Property ExpressionSystem As IExpressionSystem Implements IExpression.ExpressionSystem
            Get
                Return lExpressionSystem
            End Get
        End Property

        Public ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IExpressionSystemMember.ExpressionSystemMemberType
            Get
                Return lExpressionSystemMemberType
            End Get
        End Property

        Friend ReadOnly Property ExpressionType As ExpressionTypeEnum Implements IAssigningExpression.ExpressionType
            Get
                Return ExpressionTypeEnum.Table
            End Get
        End Property

        Public ReadOnly Property GlobalExpressionSystem As ExpressionSystem Implements IMathExpressionSystem.GlobalExpressionSystem
            Get
                ' Returns Nothing when the table is not attached to an expression system.
                If lExpressionSystem Is Nothing Then
                    Return Nothing
                Else
                    Return lExpressionSystem.GlobalExpressionSystem
                End If
            End Get
        End Property

        '* A non-negative number, unique for each table within an instance of the application unless more than
        '* Long.MaxValue - 1 tables have been created.
        Public ReadOnly Property Handle As Long
            Get
                Return lHandle
            End Get
        End Property

        ''' <summary>
        ''' One value serves three roles: the table name, the ITableItem text, and the IExpression
        ''' input string.
        ''' </summary>
        Public Property InputStringTableName As String Implements ITableItem.Text, IExpression.InputString
            Get
                Return lInputStringTableName
            End Get
            Set(ByVal value As String)
                ' Setting the name on a closed table throws, so callers must open the table first.
                If lIsOpen = False Then Throw New Exception("Table not open for editing.")
                ' Assigning the current name, or an empty string, does nothing and raises no
                ' event. A name therefore cannot be cleared through this setter.
                If lInputStringTableName <> value Then
                    If value <> "" Then
                        ' The undo record captures the old name before it is overwritten.
                        If lTrackUndo Then lUndoArgs.AddRecord(New UndoChangeRecordText(UndoChangeType.TableName, Me, lInputStringTableName, 1, -1))
                        ' The old parse has to be torn down before the new text is stored.
                        ' ClearParsedData detaches the old name's symbol definition from this
                        ' table, and Parse then rebuilds from the new text.
                        ClearParsedData()
                        lInputStringTableName = value
                        Parse()
                        RaiseEvent NameChanged(Me, New EventArgs)
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property IsBlank As Boolean Implements ITableItem.IsBlank
            Get
                Return lInputStringTableName = ""
            End Get
        End Property

        ''' <summary>
        ''' A partly evaluated table, with only some rows outdated, counts as not evaluated.
        ''' </summary>
        Public ReadOnly Property IsEvaluated As Boolean Implements IExpression.IsEvaluated
            Get
                Return lEvaluationState = RowEvaluationStateEnum.AllEvaluated
            End Get
        End Property

        Public ReadOnly Property IsEvaluating As Boolean
            Get
                Return lIsEvaluating
            End Get
        End Property

        Public ReadOnly Property IsGlobal() As Boolean Implements IMathExpressionSystem.IsGlobal
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return lIsOpen
            End Get
        End Property

        Public Overridable ReadOnly Property IsStatic() As Boolean
            Get
                Return False
            End Get
        End Property

        '* Returns False if the name is blank and unlinked, True if the name would be valid
        '* if it were linked.
        Public ReadOnly Property IsValid As Boolean Implements IExpression.IsValid
            Get
                Return lIsTableNameValid
            End Get
        End Property

        '* Same as Me.
        Public ReadOnly Property Table As Table Implements ITableItem.Table
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' When used as an ITableItem, the table itself stands for its name item.
        ''' </summary>
        Public ReadOnly Property ItemType As ItemTypeEnum Implements ITableItem.ItemType
            Get
                Return ItemTypeEnum.Name
            End Get
        End Property

        Public ReadOnly Property LayoutFast As Boolean
            Get
                Return lLayoutFast
            End Get
        End Property

        Public ReadOnly Property RowCount As Int32
            Get
                Return lRows.Count
            End Get
        End Property

        '* A list of table rows.
        Public ReadOnly Property Rows As ReadOnlyList(Of Row)
            Get
                Return lRows.ReadOnlyList
            End Get
        End Property

        Public ReadOnly Property Rows(ByVal index As Int32) As Row
            Get
                Return lRows(index)
            End Get
        End Property

        Friend ReadOnly Property SymbolDefAssigned As SymbolDefinition Implements IExpression.SymbolDefAssigned
            Get
                ' Stays Nothing until an atom symbol exists, for example one built by Close from a
                ' valid name.
                If lAtomSymbol Is Nothing Then
                    Return Nothing
                Else
                    Return lAtomSymbol.SymbolDef
                End If
            End Get
        End Property

        '* The name of the table.
        Public ReadOnly Property SymbolName As String
            Get
                Return lSymbolName
            End Get
        End Property

        Friend ReadOnly Property SymbolsInvoked As IEnumerable(Of SymbolDefinition)
            Get
                Return symbolsWatchingParsingExpressions
            End Get
        End Property

        Public Property TrackUndo As Boolean
            Get
                Return lTrackUndo
            End Get
            Set(ByVal value As Boolean)
                ' Setting the same value keeps any existing undo records. Turning tracking on
                ' starts a fresh UndoArgsClass, and turning it off drops the records.
                If lTrackUndo = value Then Exit Property
                lTrackUndo = value
                If value = True Then
                    lUndoArgs = New UndoArgsClass(Me)
                Else
                    lUndoArgs = Nothing
                End If
            End Set
        End Property

        Public ReadOnly Property UndoArgs As UndoArgsClass
            Get
                Return lUndoArgs
            End Get
        End Property

        Public ReadOnly Property ValidationLog As String Implements IExpression.ValidationLog
            Get
                Return lValidationLog
            End Get
        End Property

#End Region 'Properties

#Region "Methods"

        ''' <summary>
        ''' Used in constructors 
        ''' </summary>
        Friend Sub AddExpression(ByVal mx As IExpression)
            expressions.Add(mx, False)
        End Sub

        ''' <summary>
        ''' Explicit interface member that forwards to the Friend AddExpression.
        ''' </summary>
        Private Sub IExpressionSystem_AddExpression(ByVal mx As IExpression) Implements IExpressionSystem.AddExpression
            Me.AddExpression(mx)
        End Sub

        Private Sub AddSymbolAssignmentTypeWatcher(ByVal globalSymbol As String, col As Column)
            ' The watcher list for a global symbol name is created the first time a column
            ' registers for that name.
            If symbolAssignmentTypeWatchers.ContainsKey(globalSymbol) = False Then
                symbolAssignmentTypeWatchers.Add(globalSymbol, New UniqueList(Of Column))
            End If
            symbolAssignmentTypeWatchers(globalSymbol).Add(col)
        End Sub

        Private Sub AddSymbolsHostedAssignmentOverride(ByVal sdLocal As SymbolDefinition, ByVal col As Column)
            If symbolsHostedAssignmentOverridden.ContainsKey(sdLocal) = False Then
                symbolsHostedAssignmentOverridden.Add(sdLocal, New UniqueList(Of Column))
            End If
            symbolsHostedAssignmentOverridden.Item(sdLocal).Add(col)
            ' After the override is recorded, the local symbol's global binding is reset.
            ' GetSymbolDefinition performs the same step for each new local symbol.
            ResetGlobalSymbol(sdLocal)
        End Sub

        ''' <summary>
        ''' Undoes whatever parsing the name produced: it detaches the name's symbol definition and
        ''' drops the comment and symbol atoms. It also marks the name invalid and the layout stale,
        ''' and empties the validation log.
        ''' </summary>
        Private Sub ClearParsedData()

            Dim sd As SymbolDefinition

            If lAtomSymbol IsNot Nothing Then
                If lAtomSymbol.SymbolDef IsNot Nothing Then
                    sd = lAtomSymbol.SymbolDef
                    ' The table is removed as a dependent only when the name's symbol is not one
                    ' of the table's local symbols. In both cases the table is removed as an
                    ' assigning expression.
                    If Not symbolsLocal.ContainsKey(sd.Symbol) Then
                        SymbolDefinition.RemoveDependentExpression(sd, Me)
                    End If
                    SymbolDefinition.RemoveAssigningExpression(sd, Me)
                End If
            End If
            ' Layout requests are suppressed while this state is torn down, then allowed again at
            ' the end.
            ignoreLayoutRequest = True
            lIsTableNameValid = False
            isLayoutUpdated = False
            atomPrefixComment = Nothing
            atomSuffixComment = Nothing
            lAtomSymbol = Nothing
            lValidationLog = ""
            ignoreLayoutRequest = False
        End Sub

        ''' <summary>
        ''' Ends an edit session. It binds a valid name, flags contour columns and the parent system
        ''' as outdated, and evaluates the parent system when that system auto-evaluates.
        ''' </summary>
        Public Sub Close()

            Dim col As Column
            Dim sd As SymbolDefinition

            ' Calling Close on a table that is already closed does nothing and raises no events.
            If lIsOpen = False Then Exit Sub
            RaiseEvent Closing(Me, New EventArgs)
            isLayoutUpdated = False
            ignoreLayoutRequest = True
            If IsValid Then
                ' A name atom is only built when none exists yet. Only then is the table
                ' registered as an assigning expression of the symbol definition that the parent
                ' system provides for the name.
                If lAtomSymbol Is Nothing Then
                    lAtomSymbol = New AtomSymbol(Me, lSymbolName)
                    '* Try to get a symbol definition for the name of the table.
                    If lExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.None AndAlso
                   lExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.ReadOnly Then
                        sd = lExpressionSystem.GetSymbolDefinition(lSymbolName)
                        SymbolDefinition.AddAssigningExpression(sd, Me)
                        lAtomSymbol.SymbolDef = sd
                    End If
                End If
            End If
            ' contourColorsUpdated becomes True only at the end of Evaluate. If contours were not
            ' refreshed since then, each column that has a contour is reported outdated so its
            ' colours are recomputed.
            If contourColorsUpdated = False Then
                For Each col In lColumns
                    If col.HasContour Then NotifyEvaluationOutdated(col)
                Next
            End If
            ' The open flag is cleared before the parent system is notified or asked to evaluate,
            ' because Evaluate refuses to run on an open table.
            lIsOpen = False
            ignoreLayoutRequest = False
            RemoveFreeSymbols(Me)
            If lExpressionSystem IsNot Nothing Then
                ' The table is reported outdated to its parent only when some rows still need
                ' evaluation.
                If lEvaluationState <> RowEvaluationStateEnum.AllEvaluated Then
                    lExpressionSystem.NotifyEvaluationOutdated(Me)
                End If
                If lExpressionSystem.AutoEvaluate Then
                    lExpressionSystem.Evaluate()
                End If
            End If
            RaiseEvent Closed(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Returns True when already evaluated or when evaluation completes. It returns False, with
        ''' a reason in ValidationLog, when the table is open or is already evaluating.
        ''' </summary>
        Public Function Evaluate() As Boolean Implements IExpression.Evaluate

            Dim currentRow As Row
            Dim currentCell As Cell
            Dim col As Column
            Dim expression As IAssigningExpression
            Dim rowsToBeEvaluated As List(Of Row)
            Dim startTime As DateTime
            Dim spanTime As System.TimeSpan
            Dim rowNumber As Int32
            Dim i As Int32
            Dim isOffsetEvaluationPending As Boolean

            If lEvaluationState = RowEvaluationStateEnum.AllEvaluated Then Return True
            If lIsOpen Then
                lValidationLog = "Table is open for editing and must be closed before it can be evaluated."
                Return False
            ElseIf lIsEvaluating Then
                lValidationLog = "Circular reference."
                Return False
            End If
            lIsEvaluating = True
            ' The stamp is advanced before anything is evaluated. This makes stamps left over from
            ' earlier calls differ from the current one.
            If evaluationStamp = Long.MaxValue Then
                evaluationStamp = 1
            Else
                evaluationStamp += 1
            End If
            evaluatedCells.Clear()
            ' Captured before the StartEvaluating label and cleared once its pass has run. The
            ' offset-dependency pass therefore runs at most once per Evaluate call, even when
            ' isReEvalReqd forces restarts.
            isOffsetEvaluationPending = offsetDependencyManager IsNot Nothing
            '* Turn off expressions that are not time invariant until evaluation
            '* begins now.
            While i < expressions.Count
                expression = expressions(i)
                ' Only math expressions are switched. Other hosted expression types are left as
                ' they are.
                If expression.ExpressionType = ExpressionTypeEnum.MathExpression Then
                    tblMathExpression.EvaluateIfRowIndependent(expression)
                End If
                i += 1
            End While
            If lExpressionSystem IsNot Nothing Then
                lExpressionSystem.EvaluationMonitor.SubItem = Me
                lExpressionSystem.EvaluationMonitor.ProcessType = MainClassLibrary.MathExpressions.ExpressionSystem.ProcessMonitorClass.ProcessTypeEnum.Evaluation
            End If
            ' Progress is reported to the parent's monitor only after 500 ms. For example, at row
            ' 30 of 120 the fraction is 30 / 120 = 0.25.
            startTime = DateTime.Now
StartEvaluating:
            ' Each jump to StartEvaluating begins a fresh pass: the flag is cleared, the row set
            ' is chosen again, and every column's contour evaluation is invalidated.
            isReEvalReqd = False
            If lEvaluationState = Table.RowEvaluationStateEnum.NoneEvaluated Then
                ' This is the live row list, not a copy, so every row is walked.
                rowsToBeEvaluated = lRows
            Else
                rowsToBeEvaluated = outdatedRows
            End If
            For Each col In lColumns
                Column.InvalidateContourEvaluation(col)
            Next
            rowNumber = 1
            For Each currentRow In rowsToBeEvaluated
                If lExpressionSystem IsNot Nothing Then
                    spanTime = DateTime.Now - startTime
                    If spanTime.TotalMilliseconds > 500 Then
                        lExpressionSystem.EvaluationMonitor.FractionCompleteSubItem = CDbl(rowNumber) / CDbl(rowsToBeEvaluated.Count)
                    End If
                End If
                ' Rows with no outdated cells are skipped, but they still advance rowNumber for
                ' the progress fraction.
                If currentRow.outdatedCells.Count > 0 Then
                    ' The row index is set before SetEvaluatingRow so that local symbols and colon
                    ' ranges can see which row is current.
                    EvaluatingRowIndex = currentRow.Index
                    SetEvaluatingRow(Me, currentRow)

                    i = 0
                    ' A While loop re-reads Count on every step, so cells appended to
                    ' outdatedCells while this row is being evaluated are processed too.
                    While i < currentRow.outdatedCells.Count
                        currentCell = currentRow.outdatedCells(i)
                        ' A cell already stamped with the current value has been handled in this
                        ' call and is skipped.
                        If currentCell.EvaluationStamp <> evaluationStamp Then
                            If currentCell.IsEvaluated Then
                                '* This cell was depended on by another cell whose evaluation invoked
                                '* a dependency reevaluation, meaning that the code executed below
                                '* would not be necessary, because the other cell will have already
                                '* invoked this one for evaluation. (I think.)
                                Cell.UpdateContourColor(currentCell)
                            Else
                                currentCell.Evaluate()
                            End If
                            ' A requested re-evaluation abandons the rest of the pass and starts
                            ' again. evaluationStamp is not advanced by this jump, so cells
                            ' already stamped stay skipped.
                            If isReEvalReqd Then GoTo StartEvaluating
                        End If
                        i += 1
                    End While
                    ' The row's outdated list is only emptied after all of its cells have been
                    ' processed. On any later pass, this row is passed over.
                    currentRow.outdatedCells.Clear()
                End If
                rowNumber += 1
            Next
            ' Resetting the table's row index to -1 also clears each local symbol's
            ' evaluatedRowIndex. Each column's index is reset too.
            EvaluatingRowIndex = -1
            For Each col In lColumns
                col.isEveryCellInvalidated = False
                col.EvaluatingRowIndex = -1
            Next
            outdatedRows.Clear()
            ' The offset manager may mark further cells outdated. Advancing the stamp before
            ' jumping back lets those cells be evaluated again in the extra pass.
            If isOffsetEvaluationPending Then
                isOffsetEvaluationPending = False
                lIsEvaluatingInternalDependencies = True
                '* See if any offset dependencies need to be evaluated.
                offsetDependencyManager.NotifyTableEvaluating()
                lIsEvaluatingInternalDependencies = False
                evaluationStamp += 1
                GoTo StartEvaluating
            End If
            ' Undoes the row-independent switch made before the passes began.
            For Each expression In expressions
                If expression.ExpressionType = ExpressionTypeEnum.MathExpression Then
                    tblMathExpression.ResetRowIndependent(expression)
                End If
            Next
            lIsEvaluating = False
            isLayoutUpdated = False ' <-- We want the layout to correctly update after the next line of code.
            ' The state and the contour flag are set before EvaluationChanged is raised, so
            ' handlers already see an evaluated table.
            lEvaluationState = RowEvaluationStateEnum.AllEvaluated
            contourColorsUpdated = True
            ' The final stamp is written to every cell collected during this call, and the
            ' collection is then emptied.
            For Each currentCell In evaluatedCells
                currentCell.lEvaluationStamp = evaluationStamp
            Next
            evaluatedCells.Clear()
            RaiseEvent EvaluationChanged(Me, New EventArgs)
            If lExpressionSystem IsNot Nothing Then
                lExpressionSystem.EvaluationMonitor.SubItem = Nothing
            End If
            Return True
        End Function

        ''' <summary>
        ''' Evaluates a colon range such as a:b inside a table row. It gathers the symbol values of
        ''' the non-blank cells in the current row, from column a to column b in either direction,
        ''' into a 1-by-n array. Example: with columns x, y and z at consecutive indices and y blank
        ''' in this row, x:z yields [x, z] and z:x yields [z, x].
        ''' </summary>
        Friend Shared Function EvaluateColonOperation(ByVal sx1 As Subexpression, ByVal oa As AtomOperatorColon, ByVal sx2 As Subexpression, ByRef returnValue As GeneralValue) As Boolean

            Dim containerColumns As List(Of GeneralValue)
            Dim col As Column
            Dim tbl As Table
            Dim evaluationRowIndex As Int32
            Dim gv As GeneralValue
            Dim gva(,) As GeneralValue
            Dim i As Int32
            Dim index1 As Int32
            Dim index2 As Int32
            Dim increment As Int32
            Dim j As Int32
            Dim lowerIndex As Int32

            ' Fails unless the operator has a table context and a row is currently being
            ' evaluated.
            If oa.TableContext Is Nothing Then Return False
            tbl = oa.TableContext
            If tbl.EvaluatingRowIndex = -1 Then Return False
            ' Both operands must be plain atoms that name columns of the table. Any other
            ' subexpression makes the range fail.
            If sx1.SubexpressionType <> SubexpressionTypeEnum.Atom Then Return False
            If sx2.SubexpressionType <> SubexpressionTypeEnum.Atom Then Return False
            If tbl.IsColumnSymbol(DirectCast(sx1, SubexpressionAtom).Atom.Symbol) = False Then Return False
            If tbl.IsColumnSymbol(DirectCast(sx2, SubexpressionAtom).Atom.Symbol) = False Then Return False
            index1 = tbl.Columns(DirectCast(sx1, SubexpressionAtom).Atom.Symbol).Index
            index2 = tbl.Columns(DirectCast(sx2, SubexpressionAtom).Atom.Symbol).Index
            increment = 1
            ' A reversed range walks the columns downward, which reverses the order of the array.
            If index1 > index2 Then increment = -1
            containerColumns = New List(Of GeneralValue)
            evaluationRowIndex = tbl.EvaluatingRowIndex
            For j = index1 To index2 Step increment
                col = tbl.Columns(j)
                If col(evaluationRowIndex).IsBlank = False Then
                    ' If any included column's symbol fails to evaluate, the whole range fails.
                    If col.SymbolDef.Evaluate = False Then Return False
                    gv = New GeneralValue
                    GeneralValue.Assign(col.SymbolDef.Value, gv)
                    containerColumns.Add(gv, False)
                End If
                i += 1
            Next
            ' A range whose cells are all blank in this row returns False.
            If containerColumns.Count = 0 Then Return False
            ' The first dimension has bounds 0 to 0, so the result is always a single row with one
            ' entry per non-blank column.
            gva = New GeneralValue(0, containerColumns.Count - 1) {}
            lowerIndex = 0
            j = lowerIndex
            While j <= (containerColumns.Count - 1)
                gva(0, j) = containerColumns(j)
                j += 1
            End While
            returnValue.Array = gva
            Return True
        End Function

        Private Sub IExpressionSystem_Evaluate() Implements IExpressionSystem.Evaluate
            Throw New NotImplementedException("The AutoEvaluate property of a table is permanently False; the EvaluateOutdatedExpressions method is not supposed to be called.")
        End Sub

        ''' <summary>
        ''' Collects the columns from aSym1 to aSym2, in either direction, that have a symbol
        ''' definition. They are appended to retCols, which is created when Nothing, and columns
        ''' already in it are skipped. The result is True when retCols is non-empty afterwards,
        ''' which includes columns left from earlier calls with the same list.
        ''' </summary>
        Friend Shared Function GetColonOperatorColumns(ByVal tbl As Table, ByVal aSym1 As Atom, ByVal aSym2 As Atom,
                                                       ByRef retCols As List(Of Column)) As Boolean

            Dim col As Column
            Dim index1 As Int32
            Dim index2 As Int32
            Dim i As Int32
            Dim increment As Int32
            Dim gaSize(,) As GeneralValue

            ' Returns False without touching retCols when either atom is not a column symbol.
            If tbl.IsColumnSymbol(aSym1.Symbol) = False Then Return False
            If tbl.IsColumnSymbol(aSym2.Symbol) = False Then Return False
            index1 = tbl.Columns(aSym1.Symbol).Index
            index2 = tbl.Columns(aSym2.Symbol).Index
            increment = 1
            If index1 > index2 Then increment = -1
            ReDim gaSize(0, Math.Abs(index2 - index1))
            If retCols Is Nothing Then retCols = New List(Of Column)
            For i = index1 To index2 Step increment
                col = tbl.Columns(i)
                If col.SymbolDef IsNot Nothing Then
                    If retCols.Contains(col) = False Then retCols.Add(col, False)
                End If
            Next
            Return retCols.Count > 0
        End Function

        ''' <summary>
        ''' Returns the registry names of the columns from fromColumnName to toColumnName inclusive,
        ''' in either direction. Both names must be keys of columnsRegistry, because the Dictionary
        ''' indexer throws KeyNotFoundException for an unknown key.
        ''' </summary>
        Public Shared Function GetColumnRange(ByVal tbl As Table, ByVal fromColumnName As String, ByVal toColumnName As String) As String()

            Dim col As Column
            Dim fromColumn As Column
            Dim i As Int32
            Dim indexFrom As Int32
            Dim indexTill As Int32
            Dim increment As Int32
            Dim colNames As List(Of String)
            Dim toColumn As Column

            fromColumn = tbl.columnsRegistry(fromColumnName)(0)
            toColumn = tbl.columnsRegistry(toColumnName)(0)
            colNames = New List(Of String)
            indexFrom = fromColumn.Index
            indexTill = toColumn.Index
            ' Math.Sign gives +1 or -1, or 0 when both names refer to the same column. The 0 is
            ' turned into 1 so the loop runs exactly once. For indices 4 to 2, the step is -1 and
            ' the names come out as 4, 3, 2.
            increment = Math.Sign(indexTill - indexFrom)
            If increment = 0 Then increment = 1
            For i = indexFrom To indexTill Step increment
                col = tbl.lColumns(i)
                ' Only columns whose RegistryName passes IsColumnName are included, so the result
                ' can be shorter than the index span.
                If tbl.IsColumnName(col.RegistryName) Then colNames.Add(col.RegistryName, False)
            Next
            Return colNames.ToArray
        End Function

        Public Function GetNumberFormat(ByVal n As Double) As String Implements IRenderToString.GetNumberFormat
            ' The value "auto" picks a format for each number through Math1.NumberFormat. Any
            ' other value is returned unchanged as the format for every number.
            If lNumberFormat = "auto" Then
                Return Math1.NumberFormat(n)
            Else
                Return lNumberFormat
            End If
        End Function

        ''' <summary>
        ''' Builds a plain-text dump of the table's four symbol collections. The header line is
        ''' padded with dots to 200 characters, and each section shows either "(none)" or one row
        ''' per symbol.
        ''' </summary>
        Public Shared Function GetInfo(ByVal tbl As Table) As String

            Dim info As String

            info = ""
            info &= ("Table: " & tbl.ToString).PadRight(200, "."c) & vbLf
            If tbl.symbolsGlobal.Count = 0 Then
                info &= "Global Symbols: (none)" & vbLf
            Else
                info &= "Global Symbols" & vbLf & GetInfo(tbl.symbolsGlobal.Values) & vbLf
            End If
            If tbl.symbolsLocal.Count = 0 Then
                info &= "Local Symbols: (none)" & vbLf
            Else
                info &= "Local Symbols" & vbLf & GetInfo(tbl.symbolsLocal.Values) & vbLf
            End If
            If tbl.symbolsHostedAssigningExpressions.Count = 0 Then
                info &= "Hosted Assigning Expressions: (none)" & vbLf
            Else
                info &= "Hosted Assigning Expressions" & vbLf & GetInfo(tbl.symbolsHostedAssigningExpressions.Keys) & vbLf
            End If
            If tbl.symbolsWatchingParsingExpressions.Count = 0 Then
                info &= "Watching Parsing Expressions: (none)" & vbLf
            Else
                info &= "Watching Parsing Expressions" & vbLf & GetInfo(tbl.symbolsWatchingParsingExpressions) & vbLf
            End If
            Return info
        End Function

        ''' <summary>
        ''' Writes one line per symbol in fixed 25-character fields: name, link state, assignment
        ''' type, assigning and dependent expression counts, evaluated flag, value or validation
        ''' log, and free-for-removal flag. It takes a non-generic IEnumerable so the same routine
        ''' serves dictionary Values, Keys and a List.
        ''' </summary>
        Private Shared Function GetInfo(ByVal sds As IEnumerable) As String

            Dim sd As SymbolDefinition
            Dim info As String
            Dim columnWidth As Int32

            info = ""
            columnWidth = 25
            For Each sd In sds
                info &= sd.ToString.PadRight(columnWidth)
                If sd.Link Is Nothing Then
                    info &= "Not linked".PadRight(columnWidth)
                Else
                    info &= "Linked".PadRight(columnWidth)
                End If
                info &= sd.AssignmentType.ToString.PadRight(columnWidth)
                info &= sd.AssigningExpressionCount.ToString.PadRight(columnWidth)
                info &= sd.DependentExpressionCount.ToString.PadRight(columnWidth)
                info &= sd.IsEvaluated.ToString.PadRight(columnWidth)
                ' The value is only printed for evaluated symbols. Otherwise the field shows the
                ' validation log.
                If sd.IsEvaluated Then
                    info &= sd.Value.ToString.PadRight(columnWidth)
                Else
                    info &= sd.ValidationLog.PadRight(columnWidth)
                End If
                info &= sd.IsFreeForRemoval.ToString.PadRight(columnWidth)
                info &= vbLf
            Next
            Return info
        End Function

        ''' <summary>
        ''' If the passed symbol is a symbol definition key for a 
        ''' symbol in Me.SymbolDefinitions, that symbol is returned.
        ''' 
        ''' If the passed symbol is already the key in symbolsLocal
        ''' to a tblSymbolDefinition, that tblSymbolDefinition is returned.
        ''' 
        ''' Otherwise, a new non-column tblSymbolDefinition is returned 
        ''' with that symbol as its name. The same symbol definition is 
        ''' returned for a given symbol if it is called repeatedly.
        ''' 
        ''' Column symbol definitions are created by calling 
        ''' AddColumnSymbolDefinitions.
        ''' </summary>
        ''' <param name="symbol">The name of a symbol.</param>
        ''' <remarks>Called by the table parsing routine.</remarks>
        Friend Function GetSymbolDefinition(ByVal symbol As String) As SymbolDefinition

            Dim sd As tblSymbolDefinition

            If symbolsLocal.ContainsKey(symbol) Then
                Return symbolsLocal(symbol)
            Else
                sd = New tblSymbolDefinition(symbol, Me)
                ' The new definition is already in symbolsLocal, with the table as its expression
                ' system, when its global binding is reset. Later calls with the same symbol
                ' return this same instance.
                symbolsLocal.Add(symbol, sd)
                sd.ExpressionSystem = Me
                ResetGlobalSymbol(sd)
            End If
            Return sd
        End Function

        ''' <summary>
        ''' Explicit interface member that forwards to GetSymbolDefinition, so interface callers
        ''' also receive local table symbols.
        ''' </summary>
        Private Function IMathExpressionSystem_GetSymbolDefinition(ByVal symbol As String) As SymbolDefinition Implements IMathExpressionSystem.GetSymbolDefinition
            Return Me.GetSymbolDefinition(symbol)
        End Function

        Private Sub GlobalSymbol_AssigningMathExpressionParsed(ByVal sender As Object, ByVal e As EventArgs)
            ' The sender must be a SymbolDefinition; anything else makes DirectCast throw. The
            ' hosted expression for that symbol is reset.
            ResetHostedExpression(DirectCast(sender, SymbolDefinition))
        End Sub

#End Region 'Methods

#End Region 'Size - Tables

    End Class

End Namespace
