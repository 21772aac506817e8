Option Explicit On
Option Strict On
Option Infer On

Imports System.ComponentModel, System.Globalization
Imports MainClassLibrary.Utils, MainClassLibrary.Utils.Conversions
Imports MainClassLibrary.MathExpressions.ExpressionSystem.Parser
Imports MainClassLibrary.DisplayStyles
Imports MainClassLibrary.ParserComponents
Imports MainClassLibrary.IO1
Imports MainClassLibrary.MathExpressions.Optimization

Namespace MathExpressions

    Partial Public Class Table : Implements IAssigningExpression, Table.ITableItem

        ''' <summary>
        ''' Encapsulates the table type of <see cref="SymbolDefinition"/>.
        ''' </summary>
        Public Class tblSymbolDefinition : Inherits SymbolDefinition

            ''' <summary>
            ''' Column this symbol is assigned to.
            ''' </summary>
            Public ReadOnly Property AssigningColumn As Column
                Get
                    ' Zero or several assigning columns both give Nothing, so a non-Nothing result
                    ' marks a rowvar bound to exactly one column.
                    If assigningColumns.Count = 1 Then Return assigningColumns(0) Else Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' True if this <see cref="tblSymbolDefinition"/> is assigned an assignment type of <see cref="SymbolAssignmentTypeEnum.MathExpression"/> and is dependent at most on the current row.
            ''' </summary>
            Public ReadOnly Property IsRowIndependent As Boolean
                Get
                    ' Only math-expression symbols can be row-independent; the cast below assumes
                    ' their assigning expression is always a tblMathExpression.
                    If AssignmentType <> SymbolAssignmentTypeEnum.MathExpression Then Return False
                    Return DirectCast(AssigningExpression, tblMathExpression).IsRowIndependent
                End Get
            End Property

            ''' <summary>
            ''' List of columns this rowvar is assigned to.
            ''' </summary>
            ''' 
            ''' <remarks>
            ''' Hard to say why I've kept this. It's remembered from old code where rowvars were not appended to tables.
            ''' It can give users useful information, but nonetheless should, like rowvars, be disallowed to be multiply assigned.
            ''' </remarks>
            Friend assigningColumns As New UniqueList(Of Column)

            ''' <summary>
            ''' The last evaluated row index.
            ''' </summary>
            Friend evaluatedRowIndex As Integer = -1

            ''' <summary>
            ''' Empty means no global log, and ValidationLog then returns the base log unchanged.
            ''' </summary>
            Private lGlobalValidationLog As String = ""

            ''' <summary>
            ''' Validation log registered for the table-global symbol.
            ''' </summary>
            Public Property GlobalValidationLog As String
                Get
                    Return lGlobalValidationLog
                End Get
                Friend Set(value As String)
                    lGlobalValidationLog = value
                End Set
            End Property

            ''' <summary>
            ''' The validation log, including the global validation log if one is registered.
            ''' </summary>
            Public Overrides ReadOnly Property ValidationLog As String
                Get
                    If lGlobalValidationLog = "" Then
                        Return MyBase.ValidationLog
                    Else
                        ' For example, a base log "x" and a global log "y" give "x (global symbol
                        ' validation log: y)".
                        Return MyBase.ValidationLog & " (global symbol validation log: " & lGlobalValidationLog & ")"
                    End If
                End Get
            End Property

            ''' <summary>
            ''' While True, assignment-type and evaluation-changed notifications from this symbol
            ''' are swallowed, so invalidating and re-evaluating inside Evaluate raises no events.
            ''' </summary>
            Private suppressChangeNotifications As Boolean

            ''' <summary>
            ''' Evaluation first of this <see cref="tblSymbolDefinition"/>, then the value corresponding to the current row.
            ''' </summary>
            Public Overrides Function Evaluate() As Boolean
                ' A cached value is reused only if it was computed for the row now being
                ' evaluated, or if it cannot vary between rows.
                If lIsEvaluated Then
                    If evaluatedRowIndex = table.EvaluatingRowIndex OrElse    'Otherwise, if symbolDefinition has already been evaluated for the given row...
                        IsRowIndependent Then Return True
                End If
                ' The global log is cleared only for symbols assigned to several columns.
                If assigningColumns.Count > 1 Then lGlobalValidationLog = ""
                If assigningColumns.Count = 1 Then   'This is a rowVar; evaluate it's columns.columnHeader value for the active row and then assign its value to the symbolDefinition's value.
                    ' A rowvar has no value outside row evaluation; this returns before
                    ' evaluatedRowIndex is updated.
                    If table.EvaluatingRowIndex = -1 Then Return False
                    Dim col As Column = assigningColumns(0)  'Get the only column assigned to this rowvar.
                    Dim c As Cell
                    suppressChangeNotifications = True
                    SymbolDefinition.InvalidateEvaluation(Me)
                    ' The column is repointed only when this symbol was last evaluated for a
                    ' different row.
                    If Me.evaluatedRowIndex <> table.EvaluatingRowIndex Then col.EvaluatingRowIndex = table.EvaluatingRowIndex 'Ugly, to say the least, but make sure the evaluating row index has been set as the current tbl.EvaluatingRowIndex.
                    c = col(col.EvaluatingRowIndex)
                    ' A cell already being evaluated means a circular reference. Evaluating the
                    ' rowvar's expression fails but produces the circular-reference logs.
                    If c.isEvaluating Then    'If cells expression assigned to this rowVar's columnHeader is evaluating, evaluate the rowvars mathexpression (which will be invalid), in order to generate its circular reference logs.
                        Evaluate = MyBase.Evaluate()
                    ElseIf c.IsEvaluated Then    'Otherwise, if the value of cell has already being evaluated, simply assign its value to the value of this rowVar.
                        Evaluate = True
                        GeneralValue.Assign(c.Value, Value)
                    Else
                        ' Dependencies recorded by AddDependency go to the cell on top of this
                        ' stack, so the push and pop must enclose the base evaluation exactly.
                        table.evaluatingCells.Push(c)  'Otherwise, push the cell to the table's evaluatingCell's stack.
                        Evaluate = MyBase.Evaluate() 'Evaluate this rowvar.
                        table.evaluatingCells.Pop()  'Pop this evaluating cell off the stack.
                        ' The cell is marked outdated when the new value differs from its value,
                        ' or when evaluation failed but the cell still holds a value.
                        If (Evaluate AndAlso Value <> c.Value) OrElse (Not Evaluate AndAlso c.Value.ValueType <> ValueTypeEnum.None) Then table.NotifyEvaluationOutdated(c)
                    End If
                    suppressChangeNotifications = False
                ElseIf AssignmentType = SymbolAssignmentTypeEnum.MathExpression Then 'This is either a table-global or a local symbol; simply perform the evaluation as always.
                    suppressChangeNotifications = True
                    ' Row-dependent expressions are invalidated so they are recomputed for the new
                    ' row. Row-independent ones keep their cached value.
                    If Not IsRowIndependent Then MathExpression.InvalidateEvaluation(DirectCast(AssigningExpression, MathExpression))
                    SymbolDefinition.InvalidateEvaluation(Me)
                    Evaluate = MyBase.Evaluate()
                    suppressChangeNotifications = False
                Else
                    suppressChangeNotifications = True
                    SymbolDefinition.InvalidateEvaluation(Me)
                    Evaluate = MyBase.Evaluate()
                    suppressChangeNotifications = False
                End If
                ' The row is recorded even when evaluation failed, so the first check above will
                ' not retry this row.
                evaluatedRowIndex = table.EvaluatingRowIndex
            End Function

            Friend Shared Sub InvalidateEvaluation(sd As tblSymbolDefinition)
                sd.lIsEvaluated = False
                ' Inside Evaluate this event is swallowed by suppressChangeNotifications.
                sd.OnEvaluationChanged(New EventArgs)
            End Sub

            Private table As Table

            ''' <summary>
            ''' Creates a new tblSymbolDefinition instance.
            ''' </summary>      
            ''' <param name="symbol">The name that's supposed to be defined.</param>
            Public Sub New(symbol As String, tbl As Table)
                MyBase.New(symbol)
                table = tbl
            End Sub

            Protected Overrides Sub OnAssignmentTypeChanged()
                If suppressChangeNotifications Then Exit Sub
                MyBase.OnAssignmentTypeChanged()
            End Sub

            Protected Overrides Sub OnEvaluationChanged(e As EventArgs)
                If suppressChangeNotifications Then Exit Sub
                MyBase.OnEvaluationChanged(e)
            End Sub

            Friend Shared Sub SetValueQuietly(sd As tblSymbolDefinition, val As GeneralValue)
                ' Marks the symbol evaluated and copies the value without raising any
                ' notification.
                sd.lIsEvaluated = True : GeneralValue.Assign(val, sd.Value)
            End Sub

        End Class

        ''' <summary>
        ''' Undo/Redo record for changes to cell, column or table name text.
        ''' </summary>
        Friend Class UndoChangeRecordText : Inherits UndoChangeRecord

            Private lChangeType As UndoChangeType
            Private colIndex, rowIndex As Integer
            ''' <summary>
            ''' newText is only captured by Undo, so Redo is meaningful only after an Undo of this
            ''' record.
            ''' </summary>
            Private oldText, newText As String
            Private table As Table

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return lChangeType
                End Get
            End Property

            Sub New(objType As UndoChangeType, tbl As Table, oldText As String, rowIndex As Integer, colIndex As Integer)
                Me.lChangeType = objType
                Me.table = tbl
                Me.oldText = oldText
                Me.rowIndex = rowIndex
                Me.colIndex = colIndex
            End Sub

            Public Overrides Sub Redo()
                Select Case lChangeType
                    Case UndoChangeType.CellText
                        table(rowIndex, colIndex).Text = newText
                    Case UndoChangeType.ColumnText
                        table.lColumns(colIndex).Text = newText
                    Case UndoChangeType.TableName
                        table.InputStringTableName = newText
                End Select
            End Sub

            Public Overrides Sub Undo()
                Select Case lChangeType
                    Case UndoChangeType.CellText
                        ' The current text is read before the old text is restored, so a later
                        ' Redo can reapply it.
                        newText = table(rowIndex, colIndex).Text : table(rowIndex, colIndex).Text = oldText
                    Case UndoChangeType.ColumnText
                        newText = table.lColumns(colIndex).Text : table.lColumns(colIndex).Text = oldText
                    Case UndoChangeType.TableName
                        newText = table.InputStringTableName : table.InputStringTableName = oldText
                End Select
            End Sub

        End Class

        ''' <summary>
        ''' Undo/Redo record for a removed row.
        ''' </summary>
        Partial Friend Class UndoChangeRecordRowRemoved : Inherits UndoChangeRecord

            Sub New(rw As Row)
                table = rw.Table : Me.rowIndex = rw.Index
                Dim cellTextsOld As New List(Of String)
                For Each c As Cell In rw.Cells : cellTextsOld.Add(c.Text, False) : Next
                Me.cellTextsOld = cellTextsOld.ToArray()
            End Sub

            Public Overrides Sub Redo()
                ' Removes whichever row now sits at the stored index.
                RemoveRow(table, table.Rows(rowIndex))
            End Sub

            Public Overrides Sub Undo()
                ' The texts are restored by position, so the table must have the same columns, in
                ' the same order, as when the record was created.
                Dim newRow As Row = InsertNewRow(table, rowIndex)
                Dim i As Integer
                For Each c As Cell In newRow.Cells
                    c.Text = cellTextsOld(i) : i += 1
                Next
            End Sub

        End Class

        Public Class tblMathExpression : Inherits MathExpression

            ''' <summary>
            ''' Cleared in ClearParsedData. While True, recursive evaluation is allowed.
            ''' </summary>
            Friend hasOffsetFunction As Boolean

            Private lGlobalSymbol As SymbolDefinition

            Protected Overrides ReadOnly Property AllowEvalRecursive As Boolean
                Get
                    Return hasOffsetFunction
                End Get
            End Property

            ''' <summary>
            ''' Name and column-header expressions keep their dependencies across evaluations. Every
            ''' other item clears them on each evaluation.
            ''' </summary>
            Public Overrides ReadOnly Property ClearDependenciesOnEval As Boolean
                Get
                    Select Case lTableItem.ItemType
                        Case ItemTypeEnum.Name, ItemTypeEnum.ColumnHeader : Return False
                        Case Else : Return True
                    End Select
                End Get
            End Property

            ''' <summary>
            ''' These two maps record the same cell–dependency pairs, indexed from each side.
            ''' Changes to one must be mirrored in the other.
            ''' </summary>
            Private cellsBydependency As New Dictionary(Of Dependency, List(Of Table.Cell))
            Private dependenciesByCell As New Dictionary(Of Table.Cell, List(Of Dependency))

            Private table As Table

            Public Sub New(itm As ITableItem)
                Me.lTableItem = itm : table = itm.Table
            End Sub

            Public Sub New(itm As ITableItem, localSymbol As tblSymbolDefinition, globalSymbol As SymbolDefinition)
                Me.lLocalSymbol = localSymbol : Me.lGlobalSymbol = globalSymbol : Me.lTableItem = itm : table = itm.Table
            End Sub

            Public Overrides Sub NotifyDependencyInvalidated(d As Dependency)
                Dim tbl As Table = table
                ' A dependency with no recorded cell triggers nothing. Otherwise every recorded
                ' cell is marked outdated, and the system is evaluated once afterwards if it
                ' auto-evaluates.
                If cellsBydependency.ContainsKey(d) Then
                    For Each c As Cell In cellsBydependency(d) : tbl.NotifyEvaluationOutdated(c) : Next
                    Dim xs As ExpressionSystem = tbl.lExpressionSystem
                    If xs IsNot Nothing AndAlso xs.AutoEvaluate Then xs.Evaluate()
                End If
            End Sub

            Friend Sub NotifyCellDisposed(c As Cell)
                ' Removes the cell's record and drops this expression from the cell's own
                ' dependency list.
                If Not dependenciesByCell.ContainsKey(c) Then Exit Sub
                For Each d As Dependency In dependenciesByCell(c) : cellsBydependency.Remove(d) : Next
                dependenciesByCell.Remove(c) : c.dependencies.Remove(Me)
            End Sub

            Protected Overrides Sub AddDependency(d As Dependency)
                ' Dependencies are recorded only during a cell's evaluation and are attributed to
                ' the cell on top of the stack. Outside one, nothing is recorded, not even in
                ' lDependencies.
                If table.evaluatingCells.Count = 0 Then Exit Sub
                Dim c As Cell = table.evaluatingCells.Peek()
                If Not dependenciesByCell.ContainsKey(c) Then
                    dependenciesByCell.Add(c, New List(Of Dependency))
                    ' The cell gets a back-reference to this expression the first time it gains a
                    ' dependency.
                    c.dependencies.Add(Me, False)
                End If
                If Not cellsBydependency.ContainsKey(d) Then cellsBydependency.Add(d, New List(Of Cell))
                dependenciesByCell(c).Add(d, False) : cellsBydependency(d).Add(c, False) : lDependencies.Add(d, False)
            End Sub

            ''' <summary>
            ''' Same as AddDependency, except that duplicates are skipped and lDependencies is left
            ''' untouched.
            ''' </summary>
            Protected Overrides Sub NotifyDependencyRecreated(d As Dependency)
                If table.evaluatingCells.Count = 0 Then Exit Sub
                Dim c As Cell = table.evaluatingCells.Peek()
                If Not dependenciesByCell.ContainsKey(c) Then dependenciesByCell.Add(c, New List(Of Dependency)) : c.dependencies.Add(Me, False)
                If Not dependenciesByCell(c).Contains(d) Then dependenciesByCell(c).Add(d, False)
                If Not cellsBydependency.ContainsKey(d) Then cellsBydependency.Add(d, New List(Of Cell))
                If Not cellsBydependency(d).Contains(c) Then cellsBydependency(d).Add(c, False)
            End Sub

            Private lTableItem As ITableItem

            Private lLocalSymbol As tblSymbolDefinition

            Public ReadOnly Property LocalSymbol As tblSymbolDefinition
                Get
                    Return lLocalSymbol
                End Get
            End Property

            Friend Shared Sub SetValueQuietly(mx As tblMathExpression, val As GeneralValue)
                mx.lIsEvaluated = True : GeneralValue.Assign(val, mx.Value)
            End Sub

            Protected Overrides Sub ClearDependencies()
                ' With no cell being evaluated, every recorded dependency of every cell is
                ' disposed and dropped.
                If table.evaluatingCells.Count = 0 Then ClearAllDependencies(Me) : Exit Sub
                If table.evaluatingCells.Count = 0 Then Exit Sub
                Dim c As Cell = table.evaluatingCells.Peek()
                ' Clearing happens only once the top cell's row is the one being evaluated, so
                ' dependencies of a cell on another row survive.
                If c.RowIndex <> c.Table.EvaluatingRowIndex Then Exit Sub   'If evaluating cell's rowIndex hasn't been set, exit sub.
                If dependenciesByCell.ContainsKey(c) Then   'If there exist older dependencies, notify they don't do so anymore.
                    For Each d As Dependency In dependenciesByCell(c) : cellsBydependency.Remove(d) : Next : dependenciesByCell.Remove(c) : c.dependencies.Remove(Me)
                End If
            End Sub

            Private Shared Sub ClearAllDependencies(mx As Table.tblMathExpression)
                For Each c As Cell In mx.dependenciesByCell.Keys
                    ' Each dependency is disposed before being removed from both the map and
                    ' lDependencies.
                    For Each d As Dependency In mx.dependenciesByCell(c) : d.Dispose() : mx.cellsBydependency.Remove(d) : mx.lDependencies.Remove(d) : Next : c.dependencies.Remove(mx)
                Next : mx.dependenciesByCell.Clear()  'No need to keep cells which do not have dependencies.
            End Sub

            Protected Overrides Sub ClearParsedData(flags As ClearParsedDataFlags)
                ' Reparsing resets the offset flag and forces the table layout to be updated
                ' again.
                hasOffsetFunction = False : table.isLayoutUpdated = False : MyBase.ClearParsedData(flags)
            End Sub

            Public ReadOnly Property GlobalSymbol As SymbolDefinition
                Get
                    Return lGlobalSymbol
                End Get
            End Property

            ''' <summary>
            ''' Evaluate this rowvar's mathExpression for the current row of the table.
            ''' </summary>
            Public Overrides Function Evaluate() As Boolean
                Select Case lTableItem.ItemType
                    Case ItemTypeEnum.ColumnHeader
                        ' Unlike the cell branch, the column is left pointing at the table's
                        ' evaluating row afterwards.
                        Dim col As Column = DirectCast(lTableItem, Column), tbl As Table = col.Table, result As Boolean, gv1 As GeneralValue
                        ' Evaluate the columnHeader's mathexpression.
                        If col.EvaluatingRowIndex <> tbl.EvaluatingRowIndex Then col.EvaluatingRowIndex = tbl.EvaluatingRowIndex 'Ensure col's evaluating rowIndex has been set.
                        'Evaluate the columnHeader's MathExpression.
                        result = MyBase.Evaluate()
                        ' The check against Me prevents the header from evaluating itself. A
                        ' failed RQVExpression evaluation leaves the result unchanged.
                        If result AndAlso col.RQVExpression IsNot Nothing AndAlso col.RQVExpression IsNot Me AndAlso col.RQVExpression.Evaluate Then
                            Dim gv1RowProperties As ArrayPropertiesEnum = Nothing
                            gv1 = Value
                            Dim gv2 As GeneralValue = col.RQVExpression.Value
                            If gv1.ValueType = ValueTypeEnum.Array Then gv1RowProperties = GeneralValue.GetArrayProperties(gv1, True)
                            ' Units are attached only when RQVExpression yields the number 1 with
                            ' units and the header value is a unitless number or a numeric array.
                            ' For example, a header value of 5 with an RQVExpression value of 1
                            ' and some units becomes 5 with those units.
                            If gv2.Number = 1 AndAlso gv2.Units IsNot Nothing AndAlso ((gv1.ValueType = ValueTypeEnum.Number AndAlso gv1.Units Is Nothing) OrElse (gv1.ValueType = ValueTypeEnum.Array AndAlso gv1RowProperties = ArrayPropertiesEnum.Numeric)) Then
                                'Assign the units of the output of the mathexpression to the value of columnHeader.
                                GeneralValue.SetUnits(gv1, gv2.Units)
                            End If
                        End If
                        Return result
                    Case ItemTypeEnum.Cell
                        Dim c As Cell = DirectCast(lTableItem, Cell), col As Column, oldRowIndex As Integer,
                            tbl As Table = c.Table, result As Boolean
                        ' The column's previous row index is saved, so evaluating a cell of
                        ' another row leaves the column as it was.
                        col = c.Column : oldRowIndex = col.EvaluatingRowIndex
                        'Ensure col's evaluating row index has been set.
                        If oldRowIndex <> tbl.EvaluatingRowIndex Then col.EvaluatingRowIndex = tbl.EvaluatingRowIndex 'Ensure col's evaluating rowIndex has been set.
                        'Evaluate the cell's MathExpression.
                        result = MyBase.Evaluate()
                        'Reset column to its original evaluating row-index.
                        If oldRowIndex <> tbl.EvaluatingRowIndex Then col.EvaluatingRowIndex = oldRowIndex
                        Return result
                    Case Else
                        Return MyBase.Evaluate()
                End Select
            End Function

            Friend Overloads Overrides Function Evaluate(functionArgs As List(Of GeneralValue), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Select Case lTableItem.ItemType
                    Case ItemTypeEnum.ColumnHeader
                        Dim c As Column = DirectCast(lTableItem, Column), tbl As Table
                        'Exit Function if the column has been disposed (presumably by an undo oreration on a table elsewhere)
                        If c.IsDisposed Then Return False
                        tbl = c.Table
                        'Ensure c's evaluating row index has been set.
                        If c.EvaluatingRowIndex <> tbl.EvaluatingRowIndex Then c.EvaluatingRowIndex = tbl.EvaluatingRowIndex 'Ensure col's evaluating rowIndex has been set.
                        Return MyBase.Evaluate(functionArgs, returnValue, errorMessage)
                    Case ItemTypeEnum.Cell
                        Dim c As Cell = DirectCast(Me.lTableItem, Cell), tbl As Table, oldRowIndex As Integer, result As Boolean
                        'Exit Function if the cell has been disposed (presumably by an undo oreration on a table elsewhere)
                        If c.IsDisposed Then Return False
                        ' Here the comparison is with the table's row, not the column's. After the
                        ' call, the column is set back to the table's evaluating row.
                        tbl = c.Table : oldRowIndex = tbl.EvaluatingRowIndex
                        'Ensure cell's column's evaluating row index has been set.
                        If oldRowIndex <> c.RowIndex Then c.Column.EvaluatingRowIndex = c.RowIndex
                        result = MyBase.Evaluate(functionArgs, returnValue, errorMessage)
                        If oldRowIndex <> c.RowIndex Then c.Column.EvaluatingRowIndex = oldRowIndex
                        Return result
                    Case Else
                        Return MyBase.Evaluate(functionArgs, returnValue, errorMessage)
                End Select
            End Function

            Public ReadOnly Property IsRowIndependent As Boolean
                Get
                    Return lIsRowIndependent
                End Get
            End Property

            Private lIsRowIndependent As Boolean

            Friend Shared Sub ResetRowIndependent(mx As tblMathExpression)
                ' EvaluateIfRowIndependent never sets the flag to False, so callers clear it here
                ' before rechecking.
                mx.lIsRowIndependent = False
            End Sub

            Friend Shared Function EvaluateIfRowIndependent(mx As tblMathExpression) As Boolean
                ' Invalid or circular expressions count as row-independent, so they are not
                ' retried for every row.
                If Not mx.IsValid OrElse CheckForCircularAssignment(mx) Then mx.lIsRowIndependent = True : Return True
                Dim aType As SymbolAssignmentTypeEnum, sd As SymbolDefinition, tblSym As tblSymbolDefinition
                For Each tblSym In mx.SymbolsInvoked
                    aType = tblSym.AssignmentType
                    ' A non-evaluable symbol named "offset" reads other rows, and a column-bound
                    ' symbol is a rowvar; either makes the expression row-dependent.
                    If aType = SymbolAssignmentTypeEnum.NotEvaluable AndAlso tblSym.Symbol = "offset" Then Return False
                    If tblSym.AssigningColumn IsNot Nothing Then Return False
                    If aType = SymbolAssignmentTypeEnum.MathExpression OrElse aType = SymbolAssignmentTypeEnum.FunctionalExpression Then
                        ' Symbols assigned by expressions are checked recursively; one
                        ' row-dependent sub-expression is enough to return False.
                        If Not EvaluateIfRowIndependent(DirectCast(tblSym.AssigningExpression, tblMathExpression)) Then Return False
                    End If
                Next
                ' Symbols referenced as text through dependencies get the same checks as invoked
                ' symbols.
                For Each d As Dependency In mx.Dependencies
                    If d.DependencyType = DependencyTypeEnum.SymbolAsText Then
                        sd = DirectCast(d, DependencySymbolAsText).Symbol
                        If GetType(tblSymbolDefinition).IsAssignableFrom(sd.GetType) Then
                            tblSym = DirectCast(sd, tblSymbolDefinition) : aType = tblSym.AssignmentType
                            If aType = SymbolAssignmentTypeEnum.NotEvaluable AndAlso tblSym.Symbol = "offset" Then Return False
                            If GetType(tblSymbolDefinition).IsAssignableFrom(tblSym.GetType) AndAlso tblSym.AssigningColumn IsNot Nothing Then Return False
                            If aType = SymbolAssignmentTypeEnum.MathExpression OrElse aType = SymbolAssignmentTypeEnum.FunctionalExpression Then
                                If Not EvaluateIfRowIndependent(DirectCast(tblSym.AssigningExpression, tblMathExpression)) Then Return False
                            End If
                        End If
                    End If
                Next : mx.Evaluate() : mx.lIsRowIndependent = True : Return True
            End Function

            Public ReadOnly Property TableItem As ITableItem
                Get
                    Return lTableItem
                End Get
            End Property

        End Class

        Public Interface ITableItem
            ReadOnly Property Bounds As RectangleF
            ReadOnly Property IsBlank As Boolean
            ReadOnly Property ItemType As ItemTypeEnum
            ReadOnly Property Table As Table
            Property Text As String
        End Interface

        Public Enum ItemTypeEnum
            None = 0
            Name = 1
            ColumnHeader = 2
            Cell = 3
            SelectionNub = 4
        End Enum

        Public Enum PasteFlags
            None = 0
            Values = 1
            Transpose = 2
            Names = 4
        End Enum

        Public Enum SelectionDescriptorEnum
            None = 0
            ColumnHeader = 1
            Name = 2
            ''' <summary>
            ''' Values are distinct bits.
            ''' </summary>
            Cell = 4
        End Enum

        Public Enum TableDataDelimiterEnum
            Tab = 1
            Comma = 2
            Bar = 4
            Semicolon = 8
            ''' <summary>
            ''' Values are distinct bits.
            ''' </summary>
            Space = 16
        End Enum

        ''' <summary>
        ''' Evaluation state of the table's rows.
        ''' </summary>
        Public Enum RowEvaluationStateEnum
            NoneEvaluated
            SomeNotEvaluated
            AllEvaluated
        End Enum

        Public Enum BrushTypeEnum
            Hot = 1
            Selected = 2
        End Enum

        ''' <summary>
        ''' Action to perform on highlighted cells when either <see cref="Tab"/>, <see cref="[Escape]"/> or <see cref="[Return]"/> is pressed.
        ''' </summary>
        Public Enum TableMsgEnum
            None
            DeleteRowsOrColumns
            DirectionKey
            Tab
            [Return]
            [Escape]
            CopyClip
            PasteClip
        End Enum

        Friend Enum UndoChangeType
            TableName = 0
            ColumnText = 1
            CellText = 2
            ColumnAdded = 3
            ColumnRemoved = 4
            ColumnIndexChanged = 5
            ColumnSettingChanged = 6
            RowAdded = 7
            RowRemoved = 8
            Sorted = 10
        End Enum

        Public Enum InPlaceActionEnum
            ''' <summary>
            ''' The members that follow are numbered on from 100: Abs is 101, Multiply 102, Round
            ''' 103.
            ''' </summary>
            Add = 100
            Abs
            Multiply
            Round
        End Enum

    End Class

End Namespace
