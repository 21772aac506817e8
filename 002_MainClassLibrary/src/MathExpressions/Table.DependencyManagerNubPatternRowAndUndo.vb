' Supporting nested types for Table: a manager that tracks cell-to-cell references, orders and
' re-evaluates dependent cells, a selection nub placed at a range's corner, a fill-series pattern
' inferred from two cells, row data with row comparers, a drawable line, and an undo/redo history
' of change records. The dependency manager listens to the table's column, row and sort events. On
' each event it invalidates the cells affected and marks its ordering stale, then rebuilds that
' ordering lazily on the next NotifyTableEvaluating call. Pattern must be primed with FindPattern
' before GetNext, and each GetNext advances its running state. Undo records live on two stacks in
' UndoArgsClass: undoing moves a record to the redo stack, redoing moves it back, and adding a new
' record empties the redo stack.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports MainClassLibrary.MathExpressions.ExtensionMethods
Imports MathExpressions

Namespace MathExpressions
    Partial Public Class Table
        Implements IAssigningExpression, IDependentOnSymbol, IExpression, IExpressionSystem, ITableItem

        Partial Private Class DependencyInternalCellManager
            Implements IDisposable
            ''' <summary>
            ''' cellsDependsOnCells maps each cell taking part in a resolved reference, whether it
            ''' refers or is referred to, to the list of cells it refers to; a cell that is only
            ''' referred to gets an empty list. cellsSorted keeps the cells that do refer to others,
            ''' each placed after every cell it refers to. Both are rebuilt only when isSortUpdated
            ''' is False.
            ''' </summary>
            Private cellsDependsOnCells As New Dictionary(Of Cell, List(Of Cell)), cellsSorted As New List(Of Cell)
            ''' <summary>
            ''' Reference records, each holding a base cell and either an absolute position or an
            ''' offset from that cell, plus an optional column name.
            ''' </summary>
            Private deps As New List(Of DependencyCellInternal)()

            ''' <summary>
            ''' With disposing True, this detaches from the three table events attached in the
            ''' constructor and drops the records and the table reference. isDisposed is set either
            ''' way, so a second call does nothing more.
            ''' </summary>
            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
                If Not Me.isDisposed Then
                    If disposing Then
                        With Me.table
                            ' RemoveHandler with a fresh delegate still detaches the handler,
                            ' because VB delegates compare equal when they point at the same
                            ' method on the same instance.
                            RemoveHandler .ColumnsAddedOrRemoved, New EventHandler(AddressOf Table_MiscChanged)
                            RemoveHandler .RowsAddedOrRemoved, New EventHandler(AddressOf Table_MiscChanged)
                            RemoveHandler .Sorted, New EventHandler(AddressOf Table_MiscChanged)
                        End With

                        Me.deps.Clear()
                        Me.table = Nothing
                    End If

                End If

                Me.isDisposed = True
            End Sub

            ''' <summary>
            ''' Runs the managed cleanup and tells the garbage collector that no finalizer call is
            ''' needed.
            ''' </summary>
            Public Overloads Sub Dispose() Implements IDisposable.Dispose

                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' Subscribes to the same three events that Dispose detaches, so every structural
            ''' change or sort routes through Table_MiscChanged.
            ''' </summary>
            Public Sub New(tbl As Table)
                Me.table = tbl
                AddHandler tbl.ColumnsAddedOrRemoved, New EventHandler(AddressOf Table_MiscChanged)
                AddHandler tbl.RowsAddedOrRemoved, New EventHandler(AddressOf Table_MiscChanged)
                AddHandler tbl.Sorted, New EventHandler(AddressOf Table_MiscChanged)
            End Sub

            ''' <summary>
            ''' Only drops the record; isSortUpdated is not touched here, so the cached order is
            ''' rebuilt only after a table event next clears that flag.
            ''' </summary>
            Public Sub Remove(d As DependencyCellInternal)
                Me.deps.Remove(d)
            End Sub

            ''' <summary>
            ''' Rebuilds the dependency order if it is stale. When auto-evaluation applies, it then
            ''' re-evaluates each dependent cell whose referenced cells carry the table's current
            ''' evaluation stamp. lIsEvaluating makes a nested call return at once, and it is
            ''' cleared at Finished on every path.
            ''' </summary>
            Friend Sub NotifyTableEvaluating()
                Dim alwaysFalse As Boolean
                If Me.lIsEvaluating Then Return
                Me.lIsEvaluating = True
                Dim tbl = Me.table
                Dim y As List(Of Cell) = Nothing
                Dim l As ExpressionSystem = tbl.lExpressionSystem
                ' Evaluation runs only while the table is closed and has an expression system with
                ' AutoEvaluate on; otherwise only the order is rebuilt.
                Dim evaluate = (Not tbl.IsOpen) AndAlso Not l Is Nothing AndAlso l.AutoEvaluate
                If evaluate Then y = New List(Of Cell)
                ' x collects cells in discovery order and doubles as the work list for the two
                ' ordering passes below.
                Dim x As New List(Of Cell)
                Dim c As Cell, c1 As Cell
                ' isSortUpdated is set before the rebuild, so even when a cycle jumps to Finished
                ' the graph is not rebuilt again until a table event clears the flag.
                If Not Me.isSortUpdated Then
                    Me.isSortUpdated = True
                    Me.cellsDependsOnCells.Clear()
                    ' Each record is resolved against current indices. Example: an offset record
                    ' whose base cell is at row 3, column 2, with rowIndex -1, empty columnName
                    ' and columnIndex 1, points at row 2, column 3.
                    For Each d As DependencyCellInternal In Me.deps
                        If d.baseCell.IsDisposed Then
                            Continue For
                        End If
                        Dim rowIndex As Integer, columnIndex As Integer
                        ' An empty columnName means columnIndex is used, added to the base cell's
                        ' column for offsets. A name that is a column symbol uses that column's
                        ' index, and any other name resolves to column 0.
                        If d.isOffset Then
                            rowIndex = d.baseCell.RowIndex + d.rowIndex
                            If d.columnName = "" Then
                                columnIndex = d.baseCell.ColumnIndex + d.columnIndex
                            ElseIf tbl.IsColumnSymbol(d.columnName) Then
                                columnIndex = tbl.Columns(d.columnName).Index
                            Else
                                columnIndex = 0
                            End If
                        Else
                            rowIndex = d.rowIndex
                            If d.columnName = "" Then
                                columnIndex = d.columnIndex
                            ElseIf tbl.IsColumnSymbol(d.columnName) Then
                                columnIndex = tbl.Columns(d.columnName).Index
                            Else
                                columnIndex = 0
                            End If
                        End If
                        ' References that fall outside the table are skipped, so a base cell
                        ' enters the graph only if at least one of its records resolves inside.
                        If rowIndex >= 0 AndAlso rowIndex < tbl.RowCount AndAlso columnIndex >= 0 AndAlso columnIndex < tbl.ColumnCount Then
                            c1 = tbl.Cells(rowIndex, columnIndex)
                            If Not Me.cellsDependsOnCells.ContainsKey(d.baseCell) Then
                                Me.cellsDependsOnCells.Add(d.baseCell, New List(Of Cell))
                                x.Add(d.baseCell, False)
                            End If
                            If Not Me.cellsDependsOnCells.ContainsKey(c1) Then
                                Me.cellsDependsOnCells.Add(c1, New List(Of Cell))
                                x.Add(c1, False)
                            End If
                            ' The base cell depends on c1. A target named by two records of the
                            ' same base cell is added twice, which only makes the readiness check
                            ' below visit it twice.
                            Me.cellsDependsOnCells(d.baseCell).Add(c1, False)
                        End If
                    Next

                    Me.cellsSorted.Clear()
                    Dim cc As Cell, i As Integer, done As Boolean, cellsCC As List(Of Cell), f As Integer = -1
                    i = 0
                    ' First pass: cells that depend on nothing are flagged independent and leave
                    ' the work list, so they never enter cellsSorted. Every cell's listed flag is
                    ' reset here so the second pass starts fresh.
                    While i < x.Count
                        cc = x(i)
                        If Me.cellsDependsOnCells(cc).Count = 0 Then
                            cc.funcOffsetIsIndependent = True
                            x.RemoveAt(i)
                        Else
                            cc.funcOffsetIsIndependent = False
                            i += 1
                        End If
                        cc.funcOffsetIsIListed = False
                    End While

                    ' Second pass, a repeated sweep. A cell is ready when each cell it depends on
                    ' is independent or already listed; ready cells are appended to cellsSorted
                    ' and removed, so i stays put after a removal. Example: if A depends on B, B
                    ' on C, and C on nothing, sweep one skips A and lists B, sweep two lists A,
                    ' giving [B, A].
                    i = 0
                    While x.Count > 0
                        cc = x(i)
                        cellsCC = Me.cellsDependsOnCells(cc)

                        done = True
                        For Each c In cellsCC
                            If Not c.funcOffsetIsIndependent AndAlso Not c.funcOffsetIsIListed Then
                                done = False
                                Exit For
                            End If
                        Next

                        If done Then
                            Me.cellsSorted.Add(cc, False)
                            cc.funcOffsetIsIListed = True
                            x.RemoveAt(i)
                        Else
                            i += 1
                        End If

                        ' f holds the work-list size at the end of the previous sweep, so a sweep
                        ' that ends at the same size listed nothing and the remaining cells form
                        ' or wait on a cycle. Example: A and B depending on each other end two
                        ' sweeps at size 2. The code then jumps to Finished, skipping evaluation,
                        ' with cellsSorted holding only the cells listed so far.
                        If i = x.Count Then
                            If f = x.Count Then
                                GoTo Finished
                            End If
                            f = x.Count
                            i = 0
                        End If
                    End While

                    x.Clear()
                    Me.isSortUpdated = True
                End If

                ' evaluate is reused here as a per-cell flag. A cell is recomputed when any cell
                ' it depends on has a stamp equal to the table's evaluationStamp in absolute
                ' value, so the sign of a stamp does not matter.
                If evaluate Then
                    For Each c In Me.cellsSorted
                        evaluate = False
                        x = Me.cellsDependsOnCells(c)
                        For Each c1 In x
                            If alwaysFalse OrElse Math.Abs(c1.EvaluationStamp) = tbl.evaluationStamp Then
                                evaluate = True
                                Exit For
                            End If
                        Next
                        ' The cell is invalidated and queued on its row's outdatedCells and the
                        ' table's outdatedRows before Evaluate runs. Because cellsSorted places
                        ' each cell after the cells it depends on, a cell recomputed here is
                        ' visited before any of its dependents in this loop.
                        If evaluate Then
                            Cell.InvalidateEvaluation(c, True)
                            c.Row.outdatedCells.Add(c, False)
                            tbl.outdatedRows.Add(c.Row, False)
                            c.Evaluate()
                        End If
                    Next
                End If

Finished:
                Me.lIsEvaluating = False
            End Sub

            ''' <summary>
            ''' Handles column or row insertion and removal and sorting. It re-resolves each record
            ''' of a live base cell against the new layout and invalidates that base cell when the
            ''' target still lies inside the table; records whose target now falls outside are left
            ''' as they are. It then marks the order stale so the next NotifyTableEvaluating
            ''' rebuilds the graph. i starts at its Integer default of 0.
            ''' </summary>
            Private Sub Table_MiscChanged(sender As Object, e As EventArgs)
                Dim tbl As Table = Me.table
                Dim i As Integer
                Dim rowIndex As Integer, columnIndex As Integer
                Dim d As DependencyCellInternal
                While i < Me.deps.Count
                    d = Me.deps(i)
                    If d.baseCell.IsDisposed Then
                        i += 1
                        Continue While
                    End If
                    If d.isOffset Then
                        rowIndex = d.baseCell.RowIndex + d.rowIndex
                        If d.columnName = "" Then
                            columnIndex = d.baseCell.ColumnIndex + d.columnIndex
                        ElseIf tbl.IsColumnSymbol(d.columnName) Then
                            columnIndex = tbl.Columns(d.columnName).Index
                        Else
                            columnIndex = 0
                        End If
                    Else
                        rowIndex = d.rowIndex
                        If d.columnName = "" Then
                            columnIndex = d.columnIndex
                        ElseIf tbl.IsColumnSymbol(d.columnName) Then
                            columnIndex = tbl.Columns(d.columnName).Index
                        Else
                            columnIndex = 0
                        End If
                    End If
                    If rowIndex >= 0 AndAlso rowIndex < tbl.RowCount AndAlso columnIndex >= 0 AndAlso columnIndex < tbl.ColumnCount Then
                        Cell.InvalidateEvaluation(d.baseCell)
                    End If
                    i += 1
                End While
                Me.isSortUpdated = False
            End Sub
        End Class
        ''' <summary>
        ''' A small square handle centred on the lower-right corner of a cell range, exposed as a
        ''' table item of type SelectionNub; its text and blank state are not supported.
        ''' </summary>
        Public Class Nub
            Implements ITableItem
            ''' <summary>
            ''' Half the side of the handle, so the square spans twice this value in each direction.
            ''' </summary>
            Public Const nubHalfSize As Single = 1.0F
            Private lBounds As RectangleF, lBoundRange As CellRange, lLocation As PointF
            Private lTable As Table
            Public ReadOnly Property Bounds As RectangleF Implements ITableItem.Bounds
                Get
                    Return Me.lBounds
                End Get
            End Property

            ''' <summary>
            ''' Setting the range recomputes location and bounds at once, so Bounds always matches
            ''' the latest range.
            ''' </summary>
            Public Property BoundRange As CellRange
                Get
                    Return Me.lBoundRange
                End Get
                Set(value As CellRange)
                    Me.lBoundRange = value
                    Layout(Me)
                End Set
            End Property

            ''' <summary>
            ''' Every read throws NotSupportedException.
            ''' </summary>
            Public ReadOnly Property IsBlank As Boolean Implements ITableItem.IsBlank
                Get
                    Throw New NotSupportedException()
                End Get
            End Property

            Public ReadOnly Property IsBound As Boolean
                Get
                    Return Not Me.lBoundRange Is Nothing
                End Get
            End Property

            ''' <summary>
            ''' An unbound nub has empty bounds at the origin with zero size, so this returns False
            ''' for every point.
            ''' </summary>
            Public Shared Function Contains(n As Nub, p As PointF) As Boolean
                Return n.lBounds.Contains(p)
            End Function

            Public ReadOnly Property ItemType As ItemTypeEnum Implements ITableItem.ItemType
                Get
                    Return ItemTypeEnum.SelectionNub
                End Get
            End Property

            Public ReadOnly Property Location As PointF
                Get
                    Return Me.lLocation
                End Get
            End Property

            Public ReadOnly Property Table As Table Implements ITableItem.Table
                Get
                    Return Me.lTable
                End Get
            End Property

            Public Property Text As String Implements ITableItem.Text
                Get
                    Throw New NotSupportedException()
                End Get
                Set(value As String)
                    Throw New NotSupportedException()
                End Set
            End Property

            Public Sub New(tbl As Table)
                Me.lTable = tbl
            End Sub

            ''' <summary>
            ''' Centres the nub on the lower-right corner of its bound range; an unbound nub has
            ''' empty bounds.
            ''' </summary>
            Friend Shared Sub Layout(n As Nub)
                ' When unbound, only Bounds is cleared, and Location keeps its previous value.
                If n.lBoundRange Is Nothing Then
                    n.lBounds = RectangleF.Empty
                    Exit Sub
                End If
                ' Example: range bounds with Right 100 and Bottom 40 give location (100, 40) and
                ' bounds (99, 39, 2, 2).
                n.lLocation = New PointF(n.lBoundRange.Bounds.Right, n.lBoundRange.Bounds.Bottom)
                n.lBounds = New RectangleF(n.lLocation.X - nubHalfSize, n.lLocation.Y - nubHalfSize, 2 * nubHalfSize, 2 * nubHalfSize)
            End Sub
        End Class
        ''' <summary>
        ''' Extends a series from two sample cells. FindPattern compares their values and stores a
        ''' kind, a starting point and a step. Each GetNext call then advances the starting point by
        ''' the step and returns the next entry as text; if the kind is None, GetNext throws.
        ''' </summary>
        Public Class Pattern
            ''' <summary>
            ''' current holds the last value produced, starting from the second sample, and
            ''' increment holds the step. currentBool serves the boolean kind, incrementDate with
            ''' incrementDateInterval the date kind, and numberFormat the formatted number kinds.
            ''' </summary>
            Private current As New GeneralValue, currentBool As Boolean, increment As New GeneralValue
            Private incrementDate As Double, incrementDateInterval As DateIntervalEnum, numberFormat As String = ""
            ''' <summary>
            ''' prefix and suffix hold the unchanged text before and after the single varying part
            ''' of a text pattern.
            ''' </summary>
            Private lPatternType As PatternTypeEnum, prefix As String, suffix As String
            Public Enum PatternTypeEnum As Integer
                None
                AddTime
                AddNumber
                AddAlphaNumeric
                AddAlphaCapital
                AddAlphaLowerCase
                BooleanToggle
            End Enum
            Public ReadOnly Property PatternType As PatternTypeEnum
                Get
                    Return Me.lPatternType
                End Get
            End Property

            ''' <summary>
            ''' Values of different types give None. The kind is chosen by the first cell's value
            ''' type; a value type with no case here leaves the previous kind in place.
            ''' </summary>
            Public Sub FindPattern(cell0 As Cell, cell1 As Cell)
                Dim v0 As GeneralValue = cell0.Value, v1 As GeneralValue = cell1.Value
                If v0.ValueType <> v1.ValueType Then
                    Me.lPatternType = PatternTypeEnum.None
                    Return
                End If
                Select Case v0.ValueType
                    ' Example: 2 then 5 gives current 5 and increment 3, so GetNext returns "8",
                    ' then "11". numberFormat is cleared, so numbers use default formatting.
                    Case ValueTypeEnum.Number
                        Me.numberFormat = ""
                        GeneralValue.Assign(v1, Me.current)
                        GeneralValue.Operate(v1, OperatorTypeEnum.Minus, v0, Me.increment, "")
                        Me.lPatternType = PatternTypeEnum.AddNumber
                    ' The step is the interval kind returned by IO1.GetDateInterval, with the
                    ' amount placed in incrementDate.
                    Case ValueTypeEnum.Date
                        GeneralValue.Assign(v1, Me.current)
                        Me.incrementDateInterval = IO1.GetDateInterval(v0.Date, v1.Date, Me.incrementDate)
                        Me.lPatternType = PatternTypeEnum.AddTime
                    ' Only equal booleans give BooleanToggle, starting from that shared value, so
                    ' the first GetNext returns its opposite; different booleans give None.
                    Case ValueTypeEnum.Boolean
                        If v0.Boolean = v1.Boolean Then
                            Me.currentBool = v1.Boolean
                            Me.lPatternType = PatternTypeEnum.BooleanToggle
                        Else
                            Me.lPatternType = PatternTypeEnum.None
                        End If
                    ' Both texts are split into atoms and must have the same atom count and the
                    ' same number-or-not kind at each position, or the pattern is None.
                    Case ValueTypeEnum.Text
                        Dim x0 As New AlphaNumericComparable(v0.Text, True), x1 As New AlphaNumericComparable(v1.Text, True), i As Integer
                        If x0.AtomCount <> x1.AtomCount Then
                            Me.lPatternType = PatternTypeEnum.None
                            Return
                        End If
                        For i = 0 To x0.AtomCount - 1
                            If x0(i).IsNumber <> x1(i).IsNumber Then
                                Me.lPatternType = PatternTypeEnum.None
                                Return
                            End If
                        Next
                        Dim a As Boolean = False, t0 As String, t1 As String, i0 As Double, i1 As Double
                        Me.prefix = ""
                        Me.suffix = ""
                        Me.lPatternType = PatternTypeEnum.None
                        ' Exactly one atom may differ: equal atoms before it build prefix, those
                        ' after it build suffix, and a second differing atom gives None. If no
                        ' atom differs, or the differing pair fits none of the cases below, the
                        ' kind stays None.
                        For i = 0 To x0.AtomCount - 1
                            If x0(i).Text = x1(i).Text Then
                                If a Then Me.suffix &= x0(i).Text Else Me.prefix &= x0(i).Text
                            Else
                                If a Then
                                    Me.lPatternType = PatternTypeEnum.None
                                    Return
                                End If
                                a = True
                                t0 = x0(i).Text
                                t1 = x1(i).Text
                                ' Example: "A1" and "A3", if split into "A" and a number, give
                                ' prefix "A", current 3 and increment 2, so GetNext returns "A5".
                                ' The first sample's NumberFormat for that atom is kept for
                                ' output.
                                If Double.TryParse(t0, i0) AndAlso Double.TryParse(t1, i1) Then
                                    Me.current = GeneralValue.GetNew(i1)
                                    Me.numberFormat = x0(i).NumberFormat
                                    Me.increment = GeneralValue.GetNew(i1 - i0)
                                    Me.lPatternType = PatternTypeEnum.AddAlphaNumeric
                                ElseIf t0.Length = 1 AndAlso t1.Length = 1 Then
                                    Dim u0 As Byte = Encoding.ASCII.GetBytes(t0.ToCharArray)(0), u1 As Byte = Encoding.ASCII.GetBytes(t1.ToCharArray)(0)
                                    If u0 >= 65 AndAlso u0 <= 90 AndAlso u1 >= 65 AndAlso u1 <= 90 Then
                                        Me.current = GeneralValue.GetNew(CDbl(u1))
                                        Me.increment = GeneralValue.GetNew(CDbl(CInt(u1) - CInt(u0)))
                                        Me.lPatternType = PatternTypeEnum.AddAlphaCapital
                                    ElseIf u0 >= 97 AndAlso u0 <= 122 AndAlso u1 >= 97 AndAlso u1 <= 122 Then
                                        Me.current = GeneralValue.GetNew(CDbl(u1))
                                        Me.increment = GeneralValue.GetNew(CDbl(CInt(u1) - CInt(u0)))
                                        Me.lPatternType = PatternTypeEnum.AddAlphaLowerCase
                                    Else
                                        Me.lPatternType = PatternTypeEnum.None
                                    End If
                                End If
                            End If
                        Next
                End Select
            End Sub

            ''' <summary>
            ''' Each call advances the stored state, so repeated calls continue the series; the None
            ''' kind reaches the final Throw.
            ''' </summary>
            Public Function GetNext() As String
                ' A letter step that would leave A–Z wraps to A when counting up, or to Z when
                ' counting down, and the overshoot is discarded. Example: current 89 ("Y") plus 2
                ' is 91, outside the range, so the next letter is "A".
                If Me.lPatternType = PatternTypeEnum.AddAlphaCapital Then
                    Dim h As Double = Me.current.Number + Me.increment.Number
                    If h >= 65 AndAlso h <= 90 Then Me.current.Number = h Else If Me.increment.Number > 0 Then Me.current.Number = 65 Else Me.current.Number = 90
                    Dim u(0) As Byte
                    u(0) = CByte(Me.current.Number)
                    Return Me.prefix & Encoding.ASCII.GetString(u) & Me.suffix
                ElseIf Me.lPatternType = PatternTypeEnum.AddAlphaLowerCase Then
                    Dim h As Double = Me.current.Number + Me.increment.Number
                    If h >= 97 AndAlso h <= 122 Then Me.current.Number = h Else If Me.increment.Number > 0 Then Me.current.Number = 97 Else Me.current.Number = 122
                    Dim u(0) As Byte
                    u(0) = CByte(Me.current.Number)
                    Return Me.prefix & Encoding.ASCII.GetString(u) & Me.suffix
                ElseIf Me.lPatternType = PatternTypeEnum.AddAlphaNumeric Then
                    Me.current.Number += Me.increment.Number
                    Return Me.prefix & Me.current.Number.ToString(Me.numberFormat) & Me.suffix
                ElseIf Me.lPatternType = PatternTypeEnum.AddNumber Then
                    Me.current.Number += Me.increment.Number
                    Return Me.current.Number.ToString(Me.numberFormat)
                ElseIf Me.lPatternType = PatternTypeEnum.AddTime Then
                    Me.current.Date = IO1.AddDateInterval(Me.current.Date, Me.incrementDate, Me.incrementDateInterval)
                    Return "#" & Me.current.ToString & "#"
                ElseIf Me.lPatternType = PatternTypeEnum.BooleanToggle Then
                    Me.currentBool = Not Me.currentBool
                    Return Me.currentBool.ToString
                End If
                Throw New Exception
            End Function


        End Class
        ''' <summary>
        ''' One table row: its cells in column order, its layout box with ascent and descent
        ''' splitting the height, its index, and the cells queued for re-evaluation.
        ''' </summary>
        Public Class Row
            Private lAllCellsNumbers As Boolean = True
            Friend lAscent As Single
            Friend lBounds As RectangleF
            Friend lCells As New List(Of Cell)()
            ''' <summary>
            ''' Position in the table's row list; it is -1 only until the constructor sets it, and
            ''' the sort undo records rewrite it directly.
            ''' </summary>
            Friend lIndex As Integer = -1
            ''' <summary>
            ''' Cells the dependency manager queues here before it re-evaluates them.
            ''' </summary>
            Friend outdatedCells As New List(Of Cell)()
            Friend lTable As Table
            Friend Property AllCellsNumbers As Boolean
                Get
                    Return Me.lAllCellsNumbers
                End Get
                Set(value As Boolean)
                    Me.lAllCellsNumbers = value
                End Set
            End Property

            Public ReadOnly Property Bounds As RectangleF
                Get
                    Return Me.lBounds
                End Get
            End Property

            Public ReadOnly Property Cells As ReadOnlyList(Of Cell)
                Get
                    Return Me.lCells.ReadOnlyList()
                End Get
            End Property

            Default Public ReadOnly Property Item(index As Integer) As Cell
                Get
                    Return Me.lCells(index)
                End Get
            End Property

            Public ReadOnly Property Ascent As Single
                Get
                    Return Me.lAscent
                End Get
            End Property

            ''' <summary>
            ''' Descent is the height left below the ascent; for example, height 20 and ascent 14
            ''' give 6.
            ''' </summary>
            Public ReadOnly Property Descent As Single
                Get
                    Return Me.lBounds.Height - Me.lAscent
                End Get
            End Property

            Public Property Height As Single
                Get
                    Return Me.lBounds.Height
                End Get
                Set(ByVal value As Single)
                    Me.lBounds.Height = value
                End Set
            End Property

            Public ReadOnly Property Index As Integer
                Get
                    Return Me.lIndex
                End Get
            End Property

            Public ReadOnly Property Table As Table
                Get
                    Return Me.lTable
                End Get
            End Property

            Public Property Width As Single
                Get
                    Return Me.lBounds.Width
                End Get
                Set(value As Single)
                    Me.lBounds.Width = value
                End Set
            End Property

            Friend Sub New(table As Table, index As Integer)
                Me.lTable = table
                Me.lIndex = index
            End Sub

            Public Overrides Function ToString() As String
                Return "Row(" & Me.Index.ToString & ")"
            End Function
        End Class
        ''' <summary>
        ''' Orders rows by their cells in one column using Cell.CompareTo; with ascending False the
        ''' arguments are swapped, which reverses the order. ColumnIndex can be changed between
        ''' sorts to reuse one comparer.
        ''' </summary>
        Public Class RowComparer
            Implements IComparer(Of Row)
            Private ascending As Boolean, lColumnIndex As Integer, table As Table
            Public Property ColumnIndex As Integer
                Get
                    Return Me.lColumnIndex
                End Get
                Set(value As Integer)
                    Me.lColumnIndex = value
                End Set
            End Property

            Public Sub New(table As Table, columnIndex As Integer, ascending As Boolean)
                Me.table = table
                Me.lColumnIndex = columnIndex
                Me.ascending = ascending
            End Sub

            Public Function [Compare](x As Row, y As Row) As Integer Implements IComparer(Of Row).Compare
                Dim cell0 As Cell = x.Cells(Me.lColumnIndex), cell1 As Cell = y.Cells(Me.lColumnIndex)
                If Me.ascending Then
                    Return cell0.CompareTo(cell1)
                End If

                Return cell1.CompareTo(cell0)
            End Function
        End Class
        ''' <summary>
        ''' A line segment whose ends are relative to an anchor, plus a heavy flag that Draw does
        ''' not read, since the caller passes the pen. Example: points (0,0) and (10,0) with anchor
        ''' (5,5) draw from (5,5) to (15,5).
        ''' </summary>
        Public Structure LineF
            Private lHeavy As Boolean, lPoint0 As PointF, lPoint1 As PointF
            Public ReadOnly Property Heavy As Boolean
                Get
                    Return Me.lHeavy
                End Get
            End Property

            Public ReadOnly Property Point0 As PointF
                Get
                    Return Me.lPoint0
                End Get
            End Property

            Public ReadOnly Property Point1 As PointF
                Get
                    Return Me.lPoint1
                End Get
            End Property

            Friend Shared Sub Draw(ln As LineF, g As Graphics, anchor As PointF, pen As Pen)
                g.DrawLine(pen, ln.lPoint0.X + anchor.X, ln.lPoint0.Y + anchor.Y, ln.lPoint1.X + anchor.X, ln.lPoint1.Y + anchor.Y)
            End Sub

            ''' <summary>
            ''' Heavy stays False with this overload.
            ''' </summary>
            Public Sub New(p0 As PointF, p1 As PointF)
                Me.lPoint0 = p0
                Me.lPoint1 = p1
            End Sub

            Public Sub New(p0 As PointF, p1 As PointF, heavy As Boolean)
                Me.lHeavy = heavy
                Me.lPoint0 = p0
                Me.lPoint1 = p1
            End Sub
        End Structure
        ''' <summary>
        ''' Orders columns by descending lIndex because it compares y to x; for example, indices 1,
        ''' 4 and 2 come out as 4, 2, 1.
        ''' </summary>
        Private Class ColumnSorter
            Implements IComparer(Of Column)
            Public Function [Compare](x As Column, y As Column) As Integer Implements IComparer(Of Column).Compare
                Return y.lIndex.CompareTo(x.lIndex)
            End Function
        End Class
        ''' <summary>
        ''' Orders rows by descending lIndex in the same way as ColumnSorter.
        ''' </summary>
        Private Class RowSorter
            Implements IComparer(Of Row)
            Public Function [Compare](x As Row, y As Row) As Integer Implements IComparer(Of Row).Compare
                Return y.lIndex.CompareTo(x.lIndex)
            End Function
        End Class
        ''' <summary>
        ''' Holds the undo and redo history for one table. Undo pops the latest record, reverts it
        ''' and pushes it onto the redo stack, and Redo does the reverse. Each returns False when
        ''' its stack is empty.
        ''' </summary>
        Public Class UndoArgsClass
            Private table As Table
            Private redoChangeRecords As New Stack(Of UndoChangeRecord)(), undoChangeRecords As New Stack(Of UndoChangeRecord)()
            ''' <summary>
            ''' A new change empties the redo stack, because the records there were made against a
            ''' state this change has replaced.
            ''' </summary>
            Friend Sub AddRecord(r As UndoChangeRecord)
                Me.undoChangeRecords.Push(r)
                Me.redoChangeRecords.Clear()
            End Sub

            Public Sub New(tbl As Table)
                Me.table = tbl
            End Sub

            Public Function Redo() As Boolean
                If Me.redoChangeRecords.Count = 0 Then
                    Return False
                End If
                ' The table is opened if needed and closed afterwards only when it was closed
                ' before. lTrackUndo is switched off while the record replays and restored
                ' afterwards.
                Dim b As Boolean = Me.table.IsOpen
                If Not b Then Me.table.Open()
                Dim lTrackUndo As Boolean = Me.table.lTrackUndo
                If lTrackUndo Then Me.table.lTrackUndo = False
                ' The record is pushed onto the undo stack only after its Redo returns.
                Dim r As UndoChangeRecord = redoChangeRecords.Pop()
                r.Redo()
                undoChangeRecords.Push(r)
                If lTrackUndo Then Me.table.lTrackUndo = True
                If Not b Then Me.table.Close()
                Return True
            End Function
            Public Function Undo() As Boolean
                If Me.undoChangeRecords.Count = 0 Then
                    Return False
                End If
                Dim b As Boolean = Me.table.IsOpen
                If Not b Then Me.table.Open()
                Dim lTrackUndo As Boolean = Me.table.lTrackUndo
                If lTrackUndo Then Me.table.lTrackUndo = False
                Dim r As UndoChangeRecord = undoChangeRecords.Pop()
                r.Undo()
                redoChangeRecords.Push(r)
                If lTrackUndo Then Me.table.lTrackUndo = True
                If Not b Then Me.table.Close()
                Return True
            End Function

            ''' <summary>
            ''' Reverts every undo record, newest first. The records are discarded rather than moved
            ''' to the redo stack, and the redo stack is left unchanged.
            ''' </summary>
            Public Sub UndoAll()
                Dim b As Boolean = Me.table.IsOpen
                If Not b Then Me.table.Open()
                Dim lTrackUndo As Boolean = Me.table.lTrackUndo
                If lTrackUndo Then Me.table.lTrackUndo = False
                While Me.undoChangeRecords.Count > 0
                    Me.undoChangeRecords.Pop.Undo()
                End While
                If lTrackUndo Then Me.table.lTrackUndo = True
                If Not b Then Me.table.Close()
            End Sub
        End Class
        ''' <summary>
        ''' Base of all history records: each knows its kind and can replay its change with Redo or
        ''' revert it with Undo. Records keep indices rather than objects, so they rely on the table
        ''' being in the state it had when the change was made or last replayed.
        ''' </summary>
        Friend MustInherit Class UndoChangeRecord
            MustOverride ReadOnly Property ChangeType As UndoChangeType
            MustOverride Sub Redo()
            MustOverride Sub Undo()
        End Class
        ''' <summary>
        ''' Redo inserts a fresh column at the stored index, and Undo removes whichever column now
        ''' sits there.
        ''' </summary>
        Friend Class UndoChangeRecordColAdded
            Inherits UndoChangeRecord
            Private columnIndex As Integer, table As Table
            Public Sub New(tbl As Table, colIndex As Integer)
                Me.columnIndex = colIndex
                Me.table = tbl
            End Sub

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.ColumnAdded
                End Get
            End Property

            Public Overrides Sub Redo()
                InsertNewColumn(Me.table, Me.columnIndex)
            End Sub
            Public Overrides Sub Undo()
                RemoveColumn(Me.table, Me.table.lColumns(Me.columnIndex))
            End Sub
        End Class
        ''' <summary>
        ''' Undo moves the column from newIndex back to prevIndex, and Redo moves it forward again.
        ''' </summary>
        Friend Class UndoChangeRecordColIndexChanged
            Inherits UndoChangeRecord
            Private newIndex As Integer, table As Table, prevIndex As Integer
            Public Sub New(tbl As Table, prevIndex As Integer, newIndex As Integer)
                Me.prevIndex = prevIndex
                Me.newIndex = newIndex
                Me.table = tbl
            End Sub

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.ColumnIndexChanged
                End Get
            End Property

            Public Overrides Sub Redo()
                MoveColumn(Me.table, Me.prevIndex, Me.newIndex)
            End Sub
            Public Overrides Sub Undo()
                MoveColumn(Me.table, Me.newIndex, Me.prevIndex)
            End Sub
        End Class
        ''' <summary>
        ''' Copies the column's text, settings and each cell's text when constructed, so it must be
        ''' built before the column is removed.
        ''' </summary>
        Friend Class UndoChangeRecordColRemoved
            Inherits UndoChangeRecord
            Private cellTexts() As String, columnOverridesGlobal As Boolean, columnIndex As Integer, columnIsText As Boolean, columnText As String, table As Table
            Public Sub New(col As Column)
                Me.columnOverridesGlobal = col.OverrideGlobalSymbol
                Me.columnIndex = col.lIndex
                Me.columnIsText = col.IsTextColumn
                Me.columnText = col.Text
                Me.table = col.Table
                Dim s As New List(Of String)
                For Each c As Cell In col.Cells
                    s.Add(c.Text, False)
                Next
                Me.cellTexts = s.ToArray
            End Sub

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.ColumnRemoved
                End Get
            End Property

            Public Overrides Sub Redo()
                RemoveColumn(Me.table, Me.table.lColumns(Me.columnIndex))
            End Sub
            ''' <summary>
            ''' Cell texts are restored in order, which relies on the reinserted column having at
            ''' least as many cells as were saved.
            ''' </summary>
            Public Overrides Sub Undo()
                Dim col As Column = InsertNewColumn(Me.table, Me.columnIndex)
                col.Text = Me.columnText
                col.IsTextColumn = Me.columnIsText
                col.OverrideGlobalSymbol = Me.columnOverridesGlobal
                Dim a As Integer
                For Each c As Cell In col.Cells
                    c.Text = Me.cellTexts(a)
                    a += 1
                Next
            End Sub
        End Class
        ''' <summary>
        ''' Only the previous value is passed in. Undo reads the property's current value into
        ''' newValue before restoring, so a later Redo can put that value back. The property is
        ''' reached by name through Reflection.GetPropertyValue and SetPropertyValue.
        ''' </summary>
        Friend Class UndoChangeRecordColSettingChanged
            Inherits UndoChangeRecord
            Private columnIndex As Integer, newValue As Object, previousValue As Object, propertyName As String, table As Table
            Public Sub New(tbl As Table, colIndex As Integer, propertyName As String, previousValue As Object)
                Me.columnIndex = colIndex
                Me.previousValue = previousValue
                Me.propertyName = propertyName
                Me.table = tbl
            End Sub

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.ColumnSettingChanged
                End Get
            End Property

            Public Overrides Sub Redo()
                Reflection.SetPropertyValue(Me.table.lColumns(Me.columnIndex), Me.propertyName, Me.newValue)
            End Sub

            Public Overrides Sub Undo()
                Me.newValue = Reflection.GetPropertyValue(Me.table.lColumns(Me.columnIndex), Me.propertyName, Nothing, Nothing, Nothing)
                Reflection.SetPropertyValue(Me.table.lColumns(Me.columnIndex), Me.propertyName, Me.previousValue)
            End Sub
        End Class
        ''' <summary>
        ''' Records a row reordering as two parallel index lists. With the one-list constructor,
        ''' newIndices is unknown until the first Undo derives it from the rows' lIndex values.
        ''' </summary>
        Friend Class UndoChangeRecordSorted
            Inherits UndoChangeRecord
            Private oldIndices As List(Of Integer), newIndices As List(Of Integer), table As Table
            Public Sub New(tbl As Table, oldIndices As List(Of Integer))
                Me.table = tbl
                Me.oldIndices = oldIndices
            End Sub

            Public Sub New(tbl As Table, oldIndices As List(Of Integer), newIndices As List(Of Integer))
                Me.table = tbl
                Me.oldIndices = oldIndices
                Me.newIndices = newIndices
            End Sub
            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.Sorted
                End Get
            End Property

            ''' <summary>
            ''' Takes the row at each old index and gives it its new index, then removes all of
            ''' them. It applies SortStacked to newIndices with the rows alongside, then inserts
            ''' each row at its lIndex in that order.
            ''' </summary>
            Public Overrides Sub Redo()
                Dim rows As New List(Of Row), i As Integer
                For i = 0 To Me.newIndices.Count - 1
                    rows.Add(Me.table.lRows(Me.oldIndices(i)), False)
                Next
                For i = 0 To Me.newIndices.Count - 1
                    rows(i).lIndex = Me.newIndices(i)
                    Me.table.lRows.Remove(rows(i))
                Next
                Me.newIndices.SortStacked(rows)
                For i = 0 To Me.newIndices.Count - 1
                    Me.table.lRows.Insert(rows(i).lIndex, rows(i), False)
                Next
            End Sub

            Public Overrides Sub Undo()
                Dim i As Integer
                ' On the first undo without new indices, SortStacked is applied to oldIndices with
                ' the table's rows alongside. Each row's current lIndex is saved into newIndices,
                ' and lIndex is reset to the row's restored position i.
                If Me.newIndices Is Nothing Then
                    Me.newIndices = New List(Of Integer)
                    Me.oldIndices.SortStacked(Me.table.lRows)
                    For i = 0 To Me.oldIndices.Count - 1
                        Me.newIndices.Add(Me.table.lRows(i).lIndex, False)
                        Me.table.lRows(i).lIndex = i
                    Next
                Else
                    Dim rows As New List(Of Row)
                    For i = 0 To Me.oldIndices.Count - 1
                        rows.Add(Me.table.lRows(Me.newIndices(i)), False)
                    Next
                    For i = 0 To Me.oldIndices.Count - 1
                        rows(i).lIndex = Me.oldIndices(i)
                        Me.table.lRows.Remove(rows(i))
                    Next
                    Me.oldIndices.SortStacked(rows)
                    For i = 0 To Me.oldIndices.Count - 1
                        Me.table.lRows.Insert(rows(i).lIndex, rows(i), False)
                    Next
                End If
            End Sub

        End Class
        ''' <summary>
        ''' Redo inserts a fresh row at the stored index, and Undo removes the row now at that
        ''' index.
        ''' </summary>
        Friend Class UndoChangeRecordRowAdded
            Inherits UndoChangeRecord
            Private rowIndex As Integer, table As Table
            Public Sub New(tbl As Table, rowIndex As Integer)
                Me.rowIndex = rowIndex
                Me.table = tbl
            End Sub

            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.RowAdded
                End Get
            End Property

            Public Overrides Sub Redo()
                InsertNewRow(Me.table, Me.rowIndex)
            End Sub
            Public Overrides Sub Undo()
                RemoveRow(Me.table, Me.table.lRows(Me.rowIndex))
            End Sub
        End Class
        Partial Friend Class UndoChangeRecordRowRemoved
            Inherits UndoChangeRecord
            ''' <summary>
            ''' Holds the removed row's index and its cells' texts for restoring.
            ''' </summary>
            Private rowIndex As Integer, cellTextsOld() As String, table As Table
            Public Overrides ReadOnly Property ChangeType As UndoChangeType
                Get
                    Return UndoChangeType.RowRemoved
                End Get
            End Property

        End Class
    End Class
End Namespace
