Imports MainClassLibrary.TextFunctions
Imports MainClassLibrary.MatrixFunctions

Namespace MathExpressions
Partial Public Class Table

#Region "Symbolic table name registers and management"

    Private Sub ResetGlobalSymbol(ByVal sdLocal As SymbolDefinition)
        'catches all potential symbol value resets in including parsing errors and resets via other columns not exposed here.

        If isRemovingSymbolDependencies Then Exit Sub

        ' Returns early while RemoveSymbolDependencies is unlinking the same symbols.
        Dim sdGlobal As SymbolDefinition = Nothing
        If symbolsGlobal.ContainsKey(sdLocal.Symbol) Then
            sdGlobal = symbolsGlobal(sdLocal.Symbol)

        ElseIf lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
            sdGlobal = lExpressionSystem.GetSymbolDefinition(sdLocal.Symbol)
            symbolsGlobal.Add(sdLocal.Symbol, sdGlobal)
            SymbolDefinition.AddDependentExpression(sdGlobal, Me)

        End If

        ' An overridden symbol loses its hosted expression. Otherwise it is reset from the global
        ' definition, which is skipped when none was found.
        If symbolsHostedAssignmentOverridden.ContainsKey(sdLocal) Then
            RemoveHostedExpression(sdLocal, sdGlobal)
        Else
            If sdGlobal IsNot Nothing Then ResetHostedExpression(sdGlobal)
        End If

    End Sub

    ''' <summary>
    ''' Keeps columnsRegistry mapping each name to the columns that use it. Several columns may
    ''' share a name. A name stays registered only while at least one column holds it, so
    ''' ContainsKey implies a non-empty list.
    ''' </summary>
    Private Sub ModifyColumnRegistry(ByVal col As Column, ByVal name As String, ByVal add As Boolean)
        If add Then
            'the name is added and assigned to the column.
            If Not columnsRegistry.ContainsKey(name) Then
                'the name is registered with the table
                columnsRegistry.Add(name, New UniqueList(Of Column))
            End If

            columnsRegistry(name).Add(col)                      'the name is added and assigned to the column.

        Else
            'the name is removed from the column
            columnsRegistry(name).Remove(col)                   'the name is removed from the column.

            If columnsRegistry(name).Count = 0 Then
                'the name is unregistered from the table.
                columnsRegistry.Remove(name)
            End If

        End If
    End Sub

#End Region

#Region "Table and row management"

    Public Sub Open()
        ' A static table is never opened, and calling Open on an open table changes nothing.
        If IsStatic Then Exit Sub
        If Not lIsOpen Then lIsOpen = True
    End Sub

    Public Sub InvalidateLayout()
        isLayoutUpdated = False
    End Sub

    ''' <summary>
    ''' No bounds check is made here; an out-of-range offset goes straight to the default indexer.
    ''' </summary>
    Public Function Offset(ByVal c As Cell, ByVal i As Integer, ByVal j As Integer) As Cell
        Return Me(c.RowIndex + i, c.ColumnIndex + j)
    End Function

    ''' <summary>
    ''' Copies tbls into tbld: expression system, font and display settings, contour gradient,
    ''' column and row counts, column headers, cells and evaluation state. tbld is opened here and
    ''' closed at the end unless suppressTableClose is True.
    ''' </summary>
    Public Shared Sub Match(ByVal tbld As Table, ByVal tbls As Table, ByVal suppressTableClose As Boolean)
        'copies the settings, columns, rows and cells of tbls into tbld.
        tbld.isMatching = True
        tbld.Open()

        If tbls.ExpressionSystem IsNot Nothing Then
            tbld.SetExpressionSystem(tbls.lExpressionSystem, tbls.ExpressionSystemMemberType)
        End If

        tbld.SetFont(tbls.lFontFamily, tbls.lFontSize)
        tbld.InputStringTableName = tbls.InputStringTableName
        tbld.NumberFormat = tbls.NumberFormat
        tbld.RenderTextMode = tbls.RenderTextMode
        tbld.RenderArrayCompact = tbls.RenderArrayCompact
        tbld.maxLogNumber = tbls.maxLogNumber
        tbld.maxTextLength = tbls.maxTextLength
        tbld.maxLengthText = tbls.maxLengthText
        tbld.minLogNumber = tbls.minLogNumber
        ' The colour count is set before the colours are copied by index below, so both gradients
        ' have the same length. The per-column contour strings later use this same count.
        tbld.ContourGradient.SetColorCount(tbls.ContourGradient.Count)

        Dim colD As Column
        Dim rowD As Row
        Dim x, y As Integer
        Dim colS As Column
        Dim rowS As Row
        Dim cellS As Cell

        For x = 0 To tbls.ContourGradient.Count - 1
            tbld.ContourGradient(x) = tbls.ContourGradient(x)
        Next

        'match the column count
        If tbls.Columns.Count > tbld.Columns.Count Then
            AddNewColumns(tbld, tbls.Columns.Count - tbld.Columns.Count)
        ElseIf tbls.Columns.Count < tbld.Columns.Count Then
            RemoveColumnRange(tbld, tbld.Columns.Count - tbls.Columns.Count)
        End If

        'match the row count
        If tbls.Rows.Count > tbld.Rows.Count Then
            AddNewRows(tbld, tbls.Rows.Count - tbld.Rows.Count)
        ElseIf tbls.Rows.Count < tbld.Rows.Count Then
            RemoveRowRange(tbld, tbld.Rows.Count - tbls.Rows.Count)
        End If

        'match the columns
        For x = 0 To tbls.Columns.Count - 1
            colS = tbls.Columns(x)
            colD = tbld.Columns(x)
            colD.IsTextColumn = colS.IsTextColumn
            colD.IsHidden = colS.IsHidden
            colD.Text = colS.Text
            colD.OverrideGlobalSymbol = colS.OverrideGlobalSymbol
            colD.RenderTextMode = colS.RenderTextMode
            colD.ShowFormulas = colS.ShowFormulas
            colD.AllCellsNumbers = colS.AllCellsNumbers
            ' The column's contour expression slots are resized to the table's gradient count
            ' before one string per gradient colour is copied.
            Column.SyncContourExpressionCount(colD)
            For y = 0 To tbld.ContourGradient.Count - 1
                colD.ContourExpressionString(y) = colS.ContourExpressionString(y)
            Next
        Next

        'match the rows and cells
        For x = 0 To tbls.Rows.Count - 1
            rowS = tbls.Rows(x)
            rowD = tbld.Rows(x)
            rowD.AllCellsNumbers = rowS.AllCellsNumbers
            For y = 0 To tbls.Columns.Count - 1
                Cell.Match(rowS(y), rowD(y))
            Next
        Next

        'match the evaluation state
        tbld.lEvaluationState = tbls.lEvaluationState
        If tbld.lEvaluationState = RowEvaluationStateEnum.SomeNotEvaluated Then
            tbld.outdatedRows.Clear()
            For Each rowS In tbls.outdatedRows
                ' Rows and cells are looked up by index in tbld. This works only because the row
                ' and column counts were matched above, so each outdated source row maps to the
                ' destination row at the same position.
                rowD = tbld.lRows(rowS.lIndex)
                tbld.outdatedRows.Add(rowD, False)
                For Each cellS In rowS.outdatedCells
                    rowD.outdatedCells.Add(rowD.lCells(cellS.ColumnIndex), False)
                Next
            Next
        End If

        tbld.isMatching = False
        ' With suppressTableClose the destination is left open, and the caller must close it.
        If Not suppressTableClose Then tbld.Close()

    End Sub

    ''' <summary>
    ''' The result is reused while lIsTableNameValid is True. The flag is set only on success, so an
    ''' invalid name is parsed again on every call.
    ''' </summary>
    Private Sub Parse()
        'parses the table name into a symbol and annotation.

        If Me.lIsTableNameValid Then Exit Sub

        ' Every exit path below must set ignoreLayoutRequest back to False.
        Me.ignoreLayoutRequest = True

        'used to hold the table name string during parse operations.
        Dim internalString As String

        'search for a table prefix comment:
        internalString = Me.lInputStringTableName

        Dim indexOfComment As Integer
        ' Only the first ": " splits off a prefix, and the prefix keeps the marker. Example:
        ' "Mass: m // kg" gives the prefix "Mass: ", then the suffix " kg" and the symbol "m".
        indexOfComment = internalString.IndexOf(": ")
        If indexOfComment <> -1 Then
            'a prefix comment is found.  Create an atom for the comment and 
            'remove the comment marker from the input string name.
            atomPrefixComment = New AtomComment(Me, internalString.Substring(0, indexOfComment + 2))
            internalString = internalString.Substring(indexOfComment + 2)
        End If

        'quit if the input string is empty
        If internalString = "" Then
            Me.lValidationLog = "Blank entry."
            Me.ignoreLayoutRequest = False
            Exit Sub
        End If

        'get the starting index of the suffix comment, should one exist.
        Dim indexOfEndComment As Integer
        ' Everything after the first "//" is suffix comment; the stored suffix excludes the marker
        ' itself.
        indexOfEndComment = internalString.IndexOf("//")
        If indexOfEndComment = -1 Then
            'no suffix comment
            internalString = internalString
        Else
            'a suffix comment exists.  Create an instance to hold the comment
            'and resize the input string to exclude the comment.
            Me.atomSuffixComment = New AtomComment(Me, internalString.Substring(indexOfEndComment + 2))
            internalString = internalString.Substring(0, indexOfEndComment)
        End If

        'test for blank symbol
        internalString = internalString.Trim()
        If internalString = "" Then
            'there is not symbol.  prefix and suffix comments have 
            'in the input string.  set the flag accordingly.
            If atomSuffixComment Is Nothing Then
                Me.lValidationLog = "Blank entry."
            Else
                ' Only reached when a suffix exists. A name that is only a prefix comment already
                ' ends as "Blank entry." at the first blank test.
                Me.lValidationLog = "Table name is purely comment."
            End If
            Me.ignoreLayoutRequest = False
            Exit Sub
        End If

        'its a legal character.  test for illegal characters. 
        Dim currentChar As Char
        For Each currentChar In illegalSymbolChars
            If internalString.Contains(currentChar) Then
                Me.lValidationLog = "Symbol contains an invalid character '" & currentChar & "'."
                Me.ignoreLayoutRequest = False
                Exit Sub
            End If
        Next

        'test for numeric
        Dim value As Double
        ' Double.TryParse uses the current culture, so text that reads as a number there, such as
        ' "12" or "1e3", is rejected as a symbol.
        If Double.TryParse(internalString, value) Then
            Me.lValidationLog = "The symbol '" & internalString & "' is not valid because it is numeric."
            Me.ignoreLayoutRequest = False
            Exit Sub
        End If

        'set the symbol name
        Me.lSymbolName = internalString

        'set the validation log
        Me.lValidationLog = "OK"

        'name is valid.
        Me.lIsTableNameValid = True

        'exit
        Me.ignoreLayoutRequest = False

    End Sub

#End Region

#Region "Construction"

    ''' <summary>
    ''' A new table starts with 3 columns and 5 rows, Times New Roman at 12, a grey-yellow-red
    ''' contour gradient and the name "Table".
    ''' </summary>
    Public Sub New()
        lAtomSymbol = Nothing
        lColumns = New List(Of Column)(New Column() {})
        columnsRegistry = New Dictionary(Of String, UniqueList(Of Column))
        ' -1 means no row is being evaluated, which NotifyEvaluationOutdated relies on.
        lEvaluatingRowIndex = -1
        evaluatedCells = New List(Of Cell)(New Cell() {})
        evaluatingCells = New Stack(Of Cell)
        expressions = New List(Of IExpression)(New IExpression() {})
        functionArgSymbolDefinitions = New Dictionary(Of String, SymbolDefinition)
        lInputStringTableName = "Table"
        maxLengthText = "M"
        maxTextLength = 1
        maxLogNumber = 1.0
        minLogNumber = 1.0
        outdatedRows = New List(Of Row)(New Row() {})
        lRows = New List(Of Row)(New Row() {})
        symbolAssignmentTypeWatchers = New Dictionary(Of String, UniqueList(Of Column))
        symbolsGlobal = New Dictionary(Of String, SymbolDefinition)
        symbolsHostedAssigningExpressions = New Dictionary(Of SymbolDefinition, IAssigningExpression)
        symbolsHostedAssignmentOverridden = New Dictionary(Of SymbolDefinition, UniqueList(Of Column))
        symbolsLocal = New Dictionary(Of String, tblSymbolDefinition)
        symbolsWatchingParsingExpressions = New List(Of SymbolDefinition)(New SymbolDefinition() {})
        symbolTrash = New UniqueList(Of SymbolDefinition)
        lFontFamily = New System.Drawing.FontFamily("Times New Roman")
        lFontSize = 12.0F
        gridlinesCol = New List(Of LineF)(New LineF() {})
        gridlinesRows = New List(Of LineF)(New LineF() {})
        lNumberFormat = "auto"
        paddingH = 2.4F
        paddingV = 2.4F
        pen = New System.Drawing.Pen(System.Drawing.Brushes.Black, 0.4F)
        lRenderTextMode = RenderTextModeEnum.IgnoreSpecialChars
        clipID = randomIDGenerator.Next()
        lDragColumnDestinationIndex = -1
        lSelectedCellRanges = New CellRangeSelection(Me)
        lSelectedColumnRanges = New ColumnRangeSelection(Me)
        lSelectionNub = New Nub(Me)

        ' nextHandle is shared, so each new table takes the next handle number.
        lHandle = nextHandle
        nextHandle += 1

        lContourGradient = New ContourGradient
        With lContourGradient
            .SetColors(New System.Drawing.Color() {System.Drawing.Color.Gray, System.Drawing.Color.Yellow, System.Drawing.Color.Red})
        End With

        ' Columns and rows are added between Open and Close, as Match also does.
        Me.Open()
        Table.AddNewColumns(Me, 3)
        Table.AddNewRows(Me, 5)
        Me.Close()
    End Sub

#End Region

#Region "Interfaces implemented: IAssigningExpression, IDependentOnSymbol, IExpression"

    Friend Sub NotifyGlobalSymbolAssignmentTypeChanged(sdGlobal As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged

        ' Records whether the table was already open, so that only an Open made by the calls below
        ' is closed here.
        Dim wasSetToOpen As Boolean = lIsOpen

        'call the symbol assignment change watchers.
        If symbolAssignmentTypeWatchers.ContainsKey(sdGlobal.Symbol) Then
            For Each col As Column In symbolAssignmentTypeWatchers(sdGlobal.Symbol)
                col.NotifyGlobalSymbolAssignmentTypeChanged(sdGlobal)
            Next
        End If

        'reset or transfer the local expression.
        If Not symbolsHostedAssignmentOverridden.ContainsKey(symbolsLocal(sdGlobal.Symbol)) Then
            RemoveHostedExpression(symbolsLocal(sdGlobal.Symbol), sdGlobal)
            ResetHostedExpression(sdGlobal)
        End If

        'if the expression system was set to open, then don't re-close it.
        'otherwise the evaluation will be missed.
        If lIsOpen AndAlso Not wasSetToOpen Then
            'the expressionSystem will recall the Close() method on this class
            'when it is not the lWorkingExpressionSystem
            Me.Close()

            'otherwise, if the expression system is open but the assignment
            'to this table has occurred, then notify the expression system
            'that this table's assignment has changed.
        ElseIf lExpressionSystem IsNot Nothing Then
            ' When the table was not closed here, an outdated table is reported to the expression
            ' system and evaluated at once if AutoEvaluate is on.
            If lEvaluationState <> RowEvaluationStateEnum.AllEvaluated Then
                lExpressionSystem.NotifyEvaluationOutdated(Me)
                If lExpressionSystem.AutoEvaluate Then lExpressionSystem.Evaluate()
            End If
        End If

    End Sub

    Friend Sub NotifyGlobalSymbolEvaluationChanged(sdGlobal As SymbolDefinition, e As System.EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged

        If lAtomSymbol IsNot Nothing AndAlso sdGlobal Is lAtomSymbol.SymbolDef Then
            'the atom symbol is column 0's local symbol definition.
            'Don't run symbol evaluation changes on this symbol, regardless of its global assignment.
            Exit Sub
        End If

        If ignoreSymbolChanged Then
            'a symbol is being assigned by another symbol, an atom is being assigned by a table,
            'or the user has specifically requested to override a symbol's value.
            Exit Sub
        End If

        'the tblSymbolDefinition will need to be updated.
        If Not symbolsHostedAssignmentOverridden.ContainsKey(symbolsLocal(sdGlobal.Symbol)) Then

            ResetHostedExpression(sdGlobal)

        End If

    End Sub

    Friend Sub NotifyLocalSymbolFreed(sd As SymbolDefinition) Implements IExpressionSystem.NotifySymbolFreed
        'free symbol of whatever type.  This is just to stash waste.
        symbolTrash.Add(sd)
    End Sub

    Friend Sub NotifyLocalSymbolAssignmentTypeChanged(sdLocal As SymbolDefinition) Implements IExpressionSystem.NotifySymbolAssignmentTypeChanged
        ' This conversion throws if sdLocal is not a tblSymbolDefinition.
        Dim sdt As tblSymbolDefinition = sdLocal

        If sdt.assigningColumns.Count = 1 Then
            'only respond if there is one assigning column, in which case the
            'assignment can be marked as outdated in the assigning column.
            Me.NotifyEvaluationOutdated(sdt.AssigningColumn)
        End If

    End Sub

    Friend Sub RemoveExpression(mx As IExpression) Implements IExpressionSystem.Remove
        ' Symbol dependencies are dropped before the expression leaves the list.
        mx.RemoveSymbolDependencies()
        Me.expressions.Remove(mx)
    End Sub

    Private Sub OnColumnsAddedOrRemoved(e As EventArgs)
        RaiseEvent ColumnsAddedOrRemoved(Me, e)
    End Sub

    Private Sub OnRowsAddedOrRemoved(e As EventArgs)
        ' More than 200 rows switches to fast layout: 201 rows gives True, 200 gives False. It is
        ' recomputed before the event so that handlers see the current value.
        lLayoutFast = lRows.Count > 200
        RaiseEvent RowsAddedOrRemoved(Me, e)
    End Sub

    Private Sub OnSorted(e As EventArgs)
        RaiseEvent Sorted(Me, e)
    End Sub

#End Region

#Region "Evaluation: Notify evaluation outdated, and evaluation"

    Private Sub NotifyEvaluationOutdated(ByVal col As Column)

        'create a table event so that when the table
        'is evaluated, all expressions live within a common eval called, TableEvaluate().

        'if the entire expression system is not in the process of an evaluation then the column should be marked as
        'outdated.  otherwise the column is already OK.

        'if the column is evaluating then the changes can be ignored.
        'This paradigm allows the assignment to column symbols to change without cells becoming outdated.  (e.g. 
        'when a table value for a symbol is stated within a square shape region without the use of setValue.
        Dim clearCells As Boolean
        ' Only these descriptors clear the cells' evaluations. Columns with other descriptors,
        ' such as SymbolCellDefined, have their cells marked outdated but keep their values.
        clearCells = ((col.Descriptor = Column.DescriptorEnum.None) OrElse
                      (col.Descriptor = Column.DescriptorEnum.Expression) OrElse
                      (col.Descriptor = Column.DescriptorEnum.SymbolExpressionDefined) OrElse
                      (col.Descriptor = Column.DescriptorEnum.SymbolGlobalDefined))

        Me.NotifyEvaluationOutdated(col, clearCells)

    End Sub

    Private Sub NotifyEvaluationOutdated(ByVal col As Column, ByVal clearCells As Boolean)

        'if not currently evaluating
        If EvaluatingRowIndex = -1 AndAlso lIsEvaluating Then
            'not currently evaluating a row, and substituted cells or
            'assignments will be overriden in the current evaluation.
            Exit Sub
        End If

        If col.isEveryCellInvalidated Then
            'the column was invalidated before this call.  exit.
            Exit Sub
        End If

        'otherwise, a request re-eval is required
        If lIsEvaluating Then
            'the request for re-eval of this table might be because a substitution is not completed
            'for the current round of table evaluations.  a reeval will be done at the end of the current
            'evaluation so that the substitutions can be completed.  A second notification of table outdate
            'is not needed because it is already scheduled for reevaluation.
            'It is simply that at the end of this evaluation, the table should not be considered as
            'evaluated because substitutions are incomplete.
            isReEvalReqd = True
        End If

        Dim cell As Cell
        For Each cell In col.Cells
            'add each cell in the column to the row maps
            cell.Row.outdatedCells.Add(cell, False)

            'invalidate the cell's evaluation
            If clearCells Then Cell.InvalidateEvaluation(cell, True)

        Next
        ' outdatedRows is emptied because NoneEvaluated treats every row as outdated; the list
        ' only matters under SomeNotEvaluated.
        outdatedRows.Clear()

        'it is impossible that all other columns are evl'd.
        SetEvaluationState(RowEvaluationStateEnum.NoneEvaluated)

        'clear cells if requested
        If clearCells Then
            col.isEveryCellInvalidated = True
            col.AllCellsNumbers = True
        End If

    End Sub

    Private Sub NotifyEvaluationOutdated(ByVal c As Cell)

        'if not currently evaluating
        If lIsEvaluating Then
            'while the expression system is evaluating, evaluation outdated notices
            'apply only to the row that is currentl evaluating.
            If EvaluatingRowIndex = -1 Then
                'a column evaluation is in process
                Exit Sub
            ElseIf c.RowIndex <> EvaluatingRowIndex Then
                'if the cell is from another row that is currently evaluated, exit.
                Exit Sub
            End If

            Cell.InvalidateEvaluation(c, True)
            c.Row.outdatedCells.Add(c, False)

            'the current row will still return its current eval, which will be good for substitutions
            'if it is matched to a new cell value (via points or columns.)

        Else
            'the expression system is not evaluating

            'invalidate the evaluation.
            Cell.InvalidateEvaluation(c, True)
            c.Row.outdatedCells.Add(c, False)

            ' Under NoneEvaluated every row already counts as outdated, so the row is not added to
            ' the list.
            If lEvaluationState = RowEvaluationStateEnum.NoneEvaluated Then
                'nothing is evaluated
            Else
                'something is evaluated
                outdatedRows.Add(c.Row, False)
                SetEvaluationState(RowEvaluationStateEnum.SomeNotEvaluated)
            End If

        End If

    End Sub

    Private Sub NotifyEvaluationOutdated(x As IExpression) Implements IExpressionSystem.NotifyEvaluationOutdated
        ' Notices are ignored while Match copies into this table.
        If Not isMatching Then
            If x.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
                'this is a non-table specific instance of a mathExpression
                Exit Sub
            End If

            ' This conversion throws if x is not a tblMathExpression.
            Dim mx As tblMathExpression = x

            'the tblMathExpression is lLocal. determine its type and invalidate its
            'evaluations/ matched items.
            Select Case mx.TableItem.ItemType
                Case ItemTypeEnum.Cell
                    'requestor is a cell
                    Me.NotifyEvaluationOutdated(DirectCast(mx.TableItem, Cell))

                Case ItemTypeEnum.ColumnHeader : Dim col As Column = mx.TableItem
                    ' While a row is evaluating, only that row's cell in the header's column is
                    ' outdated. Otherwise the whole column is, and its cells are also cleared for
                    ' SymbolCellDefined when mx is the column's RQVExpression.
                    If Not Me.EvaluatingRowIndex >= 0 Then
                        'requestor is a column symbol or table cell symbol.
                        Me.NotifyEvaluationOutdated(col, (col.Descriptor = Column.DescriptorEnum.None) OrElse
                                                         (col.Descriptor = Column.DescriptorEnum.Expression) OrElse
                                                         (col.Descriptor = Column.DescriptorEnum.SymbolExpressionDefined) OrElse
                                                         (col.Descriptor = Column.DescriptorEnum.SymbolGlobalDefined) OrElse
                                                         (col.Descriptor = Column.DescriptorEnum.SymbolCellDefined AndAlso mx Is col.RQVExpression))
                    Else
                        'assume that another cell is asking for an assignment
                        Me.NotifyEvaluationOutdated(Me(EvaluatingRowIndex, col.Index))
                    End If

                    'Not required to notify the columnn of symbol evaluation because that is scheduled for re-evaluation at a higher level.

                Case ItemTypeEnum.Name
                    'some other tblSymbolDefinition requests an evaluation.
                    If mx.LocalSymbol IsNot Nothing Then
                        tblSymbolDefinition.InvalidateEvaluation(mx.LocalSymbol)
                    End If

            End Select

        End If

    End Sub

#End Region

#Region "Interface implementations: IExpressionSystem delegates to Table properties and methods"

    Friend Sub RequestSymbolNames(ByVal functionArgSpecialType As FunctionArgSpecialTypeEnum, rgx As System.Text.RegularExpressions.Regex, tbls As IEnumerable(Of Table), ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolNames
        ' Without an expression system nothing is added, not even this table's column names.
        If Me.lExpressionSystem Is Nothing Then
            Exit Sub
        End If
        lExpressionSystem.RequestSymbolNames(functionArgSpecialType, rgx, tbls, lst)

        'add the column symbols of the local table
        Table.RequestColumnNames(Me, rgx, True, lst)

        Dim tbl As Table
        For Each tbl In tbls
            ' This table's names were already added above.
            If tbl Is Me Then
                'do not call the local table
                Continue For
            Else
                'add the names of all columns that match the request, but only if
                'the input strings are unique
                Table.RequestColumnNames(tbl, rgx, True, lst)

            End If
        Next

    End Sub

#End Region

#Region "Search and replace"

    ''' <summary>
    ''' Replaces oldSymbol with newSymbol in every table expression that depends on this table's
    ''' local copy of sdGlobal. The local symbol must exist, or the lookup throws.
    ''' </summary>
    Public Sub ReplaceReferencedSymbol(ByVal sdGlobal As SymbolDefinition, ByVal oldSymbol As String, ByVal newSymbol As String)
        Dim dependents As IDependentOnSymbol()
        Dim mx As tblMathExpression

        'replace all instances of the symbol in mathExpressions
        Dim sdLocal As SymbolDefinition = symbolsLocal(sdGlobal.Symbol)
        If sdLocal.DependentExpressionCount = 0 Then Exit Sub
        Dim wasOpen As Boolean = lIsOpen
        ' Open is a flag, not a count, so the table is closed at the end only if this method
        ' opened it.
        If Not wasOpen Then Me.Open()
        ' Escaping makes oldSymbol match literally, even when it contains regex characters such as
        ' "." or "+".
        Dim patternString As String = System.Text.RegularExpressions.Regex.Escape(oldSymbol)
        Global.MainClassLibrary.MathExpressions.ExpressionSystem.AppendSymbolSearchPattern(patternString)
        Dim rgx As New System.Text.RegularExpressions.Regex(patternString)
        ' The loop runs over a fixed copy, so edits that change the dependent list do not disturb
        ' the enumeration.
        dependents = sdLocal.DependentExpressions.ToArray
        For Each x As IDependentOnSymbol In dependents
            If GetType(tblMathExpression).IsAssignableFrom(x.GetType) Then
                mx = x
                If rgx.IsMatch(mx.InputString) Then
                    'the input string contains the rgx. either replace in column text or
                    'the input string
                    Select Case mx.TableItem.ItemType
                        ' Cells and column headers are edited through Text so that the owning item
                        ' takes the new text; other expressions get InputString directly.
                        Case ItemTypeEnum.Cell : DirectCast(mx.TableItem, Cell).Text = rgx.Replace(mx.InputString, newSymbol)
                        Case ItemTypeEnum.ColumnHeader : DirectCast(mx.TableItem, Column).Text = rgx.Replace(mx.InputString, newSymbol)
                        Case Else : mx.InputString = rgx.Replace(mx.InputString, newSymbol)
                    End Select
                End If
            End If
        Next
        If Not wasOpen Then Me.Close()

    End Sub

    ''' <summary>
    ''' Same replacement as ReplaceReferencedSymbol, but keyed by oldSymbol in symbolsLocal, and
    ''' nothing happens if it is absent.
    ''' </summary>
    Public Sub ReplaceReferencedSymbolLocal(ByVal oldSymbol As String, ByVal newSymbol As String)
        'replaces all instances of the old symbol with the new symbol for the
        'specified table only.

        'exit if the symbol does not exist as a local symbol.
        If Not symbolsLocal.ContainsKey(oldSymbol) Then Exit Sub

        Dim dependents As IDependentOnSymbol()
        Dim mx As tblMathExpression

        'replace all instances of the symbol in mathExpressions
        Dim sdLocal As SymbolDefinition = symbolsLocal(oldSymbol)
        If sdLocal.DependentExpressionCount = 0 Then Exit Sub
        Dim wasOpen As Boolean = lIsOpen
        If Not wasOpen Then Me.Open()
        Dim patternString As String = System.Text.RegularExpressions.Regex.Escape(oldSymbol)
        Global.MainClassLibrary.MathExpressions.ExpressionSystem.AppendSymbolSearchPattern(patternString)
        Dim rgx As New System.Text.RegularExpressions.Regex(patternString)
        dependents = sdLocal.DependentExpressions.ToArray
        For Each x As IDependentOnSymbol In dependents
            If GetType(tblMathExpression).IsAssignableFrom(x.GetType) Then
                mx = x
                If rgx.IsMatch(mx.InputString) Then
                    'the input string contains the rgx. either replace in column text or
                    'the input string
                    Select Case mx.TableItem.ItemType
                        Case ItemTypeEnum.Cell : DirectCast(mx.TableItem, Cell).Text = rgx.Replace(mx.InputString, newSymbol)
                        Case ItemTypeEnum.ColumnHeader : DirectCast(mx.TableItem, Column).Text = rgx.Replace(mx.InputString, newSymbol)
                        Case Else : mx.InputString = rgx.Replace(mx.InputString, newSymbol)
                    End Select
                End If
            End If
        Next
        If Not wasOpen Then Me.Close()

    End Sub

#End Region

#Region "Column registry"

    ''' <summary>
    ''' A name shared by two or more columns is ambiguous and counts as no column name.
    ''' IsColumnSymbol and RequestColumnNames apply the same rule.
    ''' </summary>
    Public Function IsColumnName(ByVal name As String) As Boolean
        If Not columnsRegistry.ContainsKey(name) Then Return False
        If columnsRegistry(name).Count <> 1 Then Return False
        Return True
    End Function

    Public Function IsColumnSymbol(ByVal symbol As String) As Boolean
        If Not columnsRegistry.ContainsKey(symbol) Then Return False
        If columnsRegistry(symbol).Count <> 1 Then Return False
        ' The single column must also carry a symbol definition.
        If columnsRegistry(symbol)(0).SymbolDef Is Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Appends matching names to retList without clearing it. A Nothing rgx accepts every name.
    ''' </summary>
    Shared Sub RequestColumnNames(tbl As Table,
                                            rgx As System.Text.RegularExpressions.Regex,
                                            returnSymbolsOnly As Boolean,
                                            ByRef retList As List(Of String))

        Dim concatList As New List(Of String)
        ' Column indices are collected in step with concatList so the two lists can be sorted
        ' together.
        Dim hiddenIndexStack As New List(Of Integer)
        If returnSymbolsOnly Then

            For Each kvp As KeyValuePair(Of String, UniqueList(Of Column)) In tbl.columnsRegistry
                If kvp.Value.Count = 1 AndAlso kvp.Value(0).SymbolDef IsNot Nothing Then
                    If rgx Is Nothing OrElse rgx.IsMatch(kvp.Key) Then
                        concatList.Add(kvp.Key, False)
                        hiddenIndexStack.Add(kvp.Value(0).lIndex, False)
                    End If
                End If
            Next

        Else

            For Each kvp As KeyValuePair(Of String, UniqueList(Of Column)) In tbl.columnsRegistry
                If kvp.Value.Count = 1 Then
                    If rgx Is Nothing OrElse rgx.IsMatch(kvp.Key) Then
                        concatList.Add(kvp.Key, False)
                        hiddenIndexStack.Add(kvp.Value(0).lIndex, False)
                    End If
                End If
            Next

        End If

        hiddenIndexStack.SortStacked(New PrimitiveComparer(Of Integer), concatList)

        retList.AddRange(concatList)

    End Sub

#End Region

#Region "Local symbol and expression management"

    Friend Sub RequestSymbolFunctionNames(rgx As System.Text.RegularExpressions.Regex, ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolFunctionNames
        'adds matching symbol and function names to lst that are in the current expressionSystem
        If lExpressionSystem Is Nothing Then Exit Sub

        lExpressionSystem.RequestSymbolFunctionNames(rgx, lst)

    End Sub

    Private Shared Sub RemoveFreeSymbols(ByVal tbl As Table)
        Dim x As Integer

        'remove all tblSymbolDefinitions with no dependent mathExpressions.
        'or rows or columns that are slated for deletion.

        'CASE 1: remove all or any tblSymbolDefinitions that have no 
        'dependent expressions AND are assigned to a rowEval via pointer.
        For Each kvp As KeyValuePair(Of SymbolDefinition, IAssigningExpression) In tbl.symbolsHostedAssigningExpressions
            If kvp.Key.DependentExpressionCount = 0 Then
                SymbolDefinition.RemoveAssigningExpression(kvp.Key, kvp.Value)
            End If
        Next

        'remove all symbol definitions that have no dependent expressions coming from outside.
        While x < tbl.symbolTrash.Count
            Dim sd As SymbolDefinition = tbl.symbolTrash(x)
            If sd.IsFreeForRemoval Then
                'the tblSymbolDefinition is free of dependendent mathExpressions.
                tbl.RemoveSymbol(sd)
            End If
            x += 1
        End While
        tbl.symbolTrash.Clear()

    End Sub

    Private Sub RemoveSymbolAssignmentTypeWatcher(ByVal globalSymbol As String, col As Column)
        If Not symbolAssignmentTypeWatchers.ContainsKey(globalSymbol) Then Exit Sub

        Dim sat As UniqueList(Of Column)
        sat = symbolAssignmentTypeWatchers(globalSymbol)
        sat.Remove(col)

        ' Once the last watching column is gone, the assignment type change is replayed so the
        ' symbol's hosted expression is reset.
        If sat.Count = 0 Then
            'remove the symbol watcher
            symbolAssignmentTypeWatchers.Remove(globalSymbol)

            'trigger a reset if the set value is applied.
            If symbolsGlobal.ContainsKey(globalSymbol) Then
                Me.NotifyGlobalSymbolAssignmentTypeChanged(symbolsGlobal(globalSymbol))
            End If
        End If
    End Sub

    Private Sub RemoveSymbolsHostedAssignmentOverride(ByVal sdLocal As SymbolDefinition, col As Column)

        If symbolsHostedAssignmentOverridden.ContainsKey(sdLocal) Then

            Dim uniqueCols As UniqueList(Of Column) = symbolsHostedAssignmentOverridden(sdLocal)
            uniqueCols.Remove(col)

            ' The override holds while any column keeps it. Removing the last one reverts the
            ' symbol through ResetGlobalSymbol, but only if its local definition still exists.
            If uniqueCols.Count = 0 Then
                'the override is removed from the system
                'trigger the revert
                symbolsHostedAssignmentOverridden.Remove(sdLocal)

                If Me.symbolsLocal.ContainsKey(sdLocal.Symbol) Then
                    Me.ResetGlobalSymbol(sdLocal)
                End If

            End If
        End If
    End Sub

    Private Sub RemoveHostedExpression(sdLocal As SymbolDefinition, sdGlobal As SymbolDefinition)

        If symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            Dim x As IAssigningExpression = symbolsHostedAssigningExpressions(sdLocal)
            Select Case x.ExpressionType
                Case ExpressionTypeEnum.MathExpression
                    'remove the tableExpression
                    Dim tblMx As tblMathExpression = x
                    ' A hosted math expression is detached from its expression system, and its
                    ' parse handler removed, before the assignment is freed.
                    tblMx.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)

                    'remove the parsed watchers
                    RemoveHandler sdGlobal.AssigningMathExpressionParsed, AddressOf GlobalSymbol_AssigningMathExpressionParsed
                    symbolsWatchingParsingExpressions.Remove(sdGlobal)

                    'free the assignment.
                    SymbolDefinition.RemoveAssigningExpression(sdLocal, x)

                Case Else
                    SymbolDefinition.RemoveAssigningExpression(sdLocal, x)
            End Select

            ' The entry is removed last, after the assignment has been freed.
            symbolsHostedAssigningExpressions.Remove(sdLocal)
        End If

    End Sub

    ''' <summary>
    ''' Local symbols are found before the expression system is asked.
    ''' </summary>
    Private Function hasSymbol(ByVal symbol As String) As Boolean Implements IMathExpressionSystem.HasSymbol
        'returns true if the expression system provides a value for a symbol

        If symbolsLocal.ContainsKey(symbol) Then
            'the symbol is in the prime tableExpression symbolsLocal register
            Return True
        End If

        If lExpressionSystem IsNot Nothing Then
            If lExpressionSystem.HasSymbol(symbol) Then
                Return True
            End If
        End If

        'otherwise proceed to host environment.
        Return False

    End Function

    Private Sub RemoveSymbol(ByVal sdLocal As SymbolDefinition)
        'called when another symbol definition is merged as this one is 
        'no longer referenced in the symbolsDefinition collection.
        'the hosted symbol value needs to be removed from the expression system
        'as it is no longer accessible by the symbolDefinition and a new symbolDefinition
        'has been created with the same name. (a completely new tree).
        symbolsLocal.Remove(sdLocal.Symbol)

        If symbolsGlobal.ContainsKey(sdLocal.Symbol) Then
            Dim sdGlobal As SymbolDefinition
            sdGlobal = symbolsGlobal(sdLocal.Symbol)

            'reset the values in the expression system for the symbol.
            SymbolDefinition.RemoveDependentExpression(sdGlobal, Me)
            symbolsGlobal.Remove(sdLocal.Symbol)

            'remove the hosted expression
            RemoveHostedExpression(sdLocal, sdGlobal)

        End If

        'destroy the local symbol definition
        sdLocal.ExpressionSystem = Nothing
        ' Disposed last, after the global link and the hosted expression are gone.
        sdLocal.Dispose()

    End Sub

    Friend Sub RemoveSymbolDependencies() Implements IExpression.RemoveSymbolDependencies
        'removes all symbol dependencies with the expressionSystem.
        'This is done so that when a duplicate table is swapped out, it can
        'be re-added to the expressionSystem's tblSymbol watcher derived from the 
        'original table.


        If lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then Exit Sub
        ' While this flag is set, ResetGlobalSymbol returns at once. The removals below therefore
        ' cannot re-register a global symbol or reset a hosted expression.
        Me.isRemovingSymbolDependencies = True

        'core locals
        Dim sdLocal As SymbolDefinition
        Dim sdGlobal As SymbolDefinition

        'remove the hosted and dependent symbol links
        'assumes that the table is being removed from the expressionSystem cleanly
        'and needs to be cleanly added back in in a duplicate state.
        'At this point the table should have called to remove all free/dependent expressions.
        'Otherwise, the non-dependent symbols as well as orphaned symbolsGlobal are thrown.
        For Each sdGlobal In Me.symbolsGlobal.Values
            ' Every global symbol is expected to have a local counterpart under the same name;
            ' otherwise this lookup throws.
            sdLocal = symbolsLocal(sdGlobal.Symbol)

            'remove the global linkages
            'remove the dependency between the global tblSymbolDefinition
            'and this class.
            SymbolDefinition.RemoveDependentExpression(sdGlobal, Me)

            'remove the assignment types watched by dependents.
            If symbolAssignmentTypeWatchers.ContainsKey(sdGlobal.Symbol) Then
                symbolAssignmentTypeWatchers.Remove(sdGlobal.Symbol)
            End If

            'release the local tblSymbolDefinition's link
            'expressions. Leave locals to lExpressionSystem.Cleanup()
            RemoveHostedExpression(sdLocal, sdGlobal)

        Next
        ' The dictionary is cleared after the loop rather than inside it, since changing it while
        ' enumerating its Values would throw.
        Me.symbolsGlobal.Clear()

        'set isRemoveSymbolDependencies flag.
        Me.isRemovingSymbolDependencies = False

        'remove the locals and release locks on the atom symbol.
        'this is done after other tbl symbols are release so that linkage
        'is still in place in case other tables or symbols link to the 
        'image atom.
        If lAtomSymbol IsNot Nothing AndAlso lAtomSymbol.SymbolDef IsNot Nothing Then
            ' The atom symbol is released only after the flag is cleared and all global links are
            ' gone.
            SymbolDefinition.RemoveAssigningExpression(lAtomSymbol.SymbolDef, Me)
        End If

    End Sub

#End Region

End Class

End Namespace
