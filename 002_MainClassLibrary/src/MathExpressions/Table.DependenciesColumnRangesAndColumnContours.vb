' Defines the dependency objects that tie a math expression to a table, and the column-range
' selection model and column contour logic for that table. Each TableDependency subclass answers
' HasEvaluatedItem from its own check: matching evaluation stamps on tracked cells, a changed row
' or column count, a column name that now resolves, or a constant answer. Offset-based cell
' dependencies are pooled in a per-table DependencyInternalCellManager that is created on first
' use and disposed when its last entry is removed. ColumnRange describes an inclusive span of
' columns between an anchor and a corner. ColumnRangeSelection stores those spans while the table
' is in column-header selection mode, and Column turns its contour expressions into gradient
' values and colors.
Imports System.Drawing

Namespace MathExpressions
    Partial Public Class Table
        Implements IAssigningExpression, IExpressionSystem, IDependentOnSymbol, ITableItem
#Region "Classes"

#Region "TableDependency"
        Public MustInherit Class TableDependency
            Inherits MathExpression.Dependency

            ''' <summary>
            ''' True when the owner expression belongs to the same table it depends on.
            ''' DependencyCells.Add and DependencyColumns.Add then record nothing, and
            ''' DependencyColumns does not subscribe to row changes.
            ''' </summary>
            Protected isDependentOnParentTable As Boolean

            Private lTable As Table
            Public ReadOnly Property Table() As Table
                Get
                    Return lTable
                End Get
            End Property

            ''' <summary>
            ''' The parent-table test compares the owner's ExpressionSystem with tbl by reference,
            ''' once, at construction. If the expression later moves to another system, the flag is
            ''' not updated.
            ''' </summary>
            Public Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression)
                Me.isDependentOnParentTable = ownerExpression.ExpressionSystem Is tbl
                Me.lTable = tbl
            End Sub
            Public Overrides ReadOnly Property DependencyType As DependencyTypeEnum
                Get
                    Return DependencyTypeEnum.Table
                End Get
            End Property

            ''' <summary>
            ''' In the implementations shown, True means something this dependency watches was
            ''' evaluated, disposed, resized or defined since it was created. The owner can then
            ''' decide to re-evaluate.
            ''' </summary>
            Public MustOverride Function HasEvaluatedItem() As Boolean
        End Class
#End Region

#Region "DependencyCells"
        ''' <summary>
        ''' Tracks individual cells of one table that an expression reads. Changes are detected
        ''' through the cells' evaluation stamps, not through events.
        ''' </summary>
        Public Class DependencyCells
            Inherits TableDependency

            Private lCells As UniqueList(Of Cell)

            Private Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression, tbl)
                lCells = New UniqueList(Of Cell)
            End Sub
            ''' <summary>
            ''' Searches the owner's existing dependencies for a DependencyCells, or a subtype, on
            ''' this same table (compared by reference) and reuses it. Repeated calls for one table
            ''' can therefore share one object. A new one is built only when none matches.
            ''' </summary>
            Public Shared Function GetOrCreateNew(ownerExpression As MathExpression, tbl As Table) As DependencyCells
                Dim tp As Type = GetType(DependencyCells)
                For Each dep As MathExpression.Dependency In ownerExpression.Dependencies
                    If tp.IsAssignableFrom(dep.GetType) Then
                        If DirectCast(dep, DependencyCells).Table Is tbl Then Return DirectCast(dep, DependencyCells)
                    End If
                Next
                Return New DependencyCells(ownerExpression, tbl)
            End Function

            Public ReadOnly Property Cells() As ReadOnlyList(Of Cell)
                Get
                    Return lCells.ReadOnlyList
                End Get
            End Property
            ''' <summary>
            ''' Does nothing for an expression that lives in this table. Otherwise OnRecreated is
            ''' raised after every addition.
            ''' </summary>
            Public Sub Add(c As Cell)
                If Me.isDependentOnParentTable Then Exit Sub
                lCells.Add(c)
                OnRecreated()
            End Sub
            ''' <summary>
            ''' A tracked cell counts as evaluated if it was disposed, or if its EvaluationStamp
            ''' equals the table's current evaluationStamp, meaning it was updated in the table's
            ''' latest pass. An empty cell list gives False.
            ''' </summary>
            Public Overrides Function HasEvaluatedItem() As Boolean
                For Each c As Cell In lCells
                    If (c.IsDisposed OrElse c.EvaluationStamp = Me.Table.evaluationStamp) Then Return True
                Next
                Return False
            End Function
            Protected Overrides Sub DisposeInternal()
                lCells.Clear()
                lCells = Nothing
            End Sub
        End Class
#End Region

#Region "DependencyColumns"
        ''' <summary>
        ''' Tracks whole columns of one table. Unlike DependencyCells, it also listens for rows
        ''' being added or removed, because a column reference covers every row.
        ''' </summary>
        Public Class DependencyColumns
            Inherits TableDependency

            Private lColumns As UniqueList(Of Column)

            ''' <summary>
            ''' The RowsAddedOrRemoved handler is attached only when the owner is outside this
            ''' table. DisposeInternal detaches it again.
            ''' </summary>
            Private Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression, tbl)
                lColumns = New UniqueList(Of Column)
                If Me.isDependentOnParentTable Then Exit Sub
                AddHandler tbl.RowsAddedOrRemoved, AddressOf Table_RowsAddedOrRemoved
            End Sub
            ''' <summary>
            ''' Any row insertion or deletion invalidates the owner at once, whatever the column
            ''' contents.
            ''' </summary>
            Private Sub Table_RowsAddedOrRemoved(sender As Object, e As EventArgs)
                Me.OwnerExpression.NotifyDependencyInvalidated(Me)
            End Sub
            Public Sub Add(c As Column)
                If Me.isDependentOnParentTable Then Exit Sub
                Me.lColumns.Add(c)
                OnRecreated()
            End Sub
            ''' <summary>
            ''' Same reuse rule as DependencyCells.GetOrCreateNew: an existing DependencyColumns for
            ''' this table, found by reference, is returned instead of a new one.
            ''' </summary>
            Public Shared Function GetOrCreateNew(ownerExpression As MathExpression, tbl As Table) As DependencyColumns
                Dim tp As Type = GetType(DependencyColumns)
                For Each dep As MathExpression.Dependency In ownerExpression.Dependencies
                    If tp.IsAssignableFrom(dep.GetType) Then
                        If DirectCast(dep, DependencyColumns).Table Is tbl Then Return DirectCast(dep, DependencyColumns)
                    End If
                Next
                Return New DependencyColumns(ownerExpression, tbl)
            End Function

            Public ReadOnly Property Columns() As ReadOnlyList(Of Column)
                Get
                    Return lColumns.ReadOnlyList
                End Get
            End Property

            ''' <summary>
            ''' A disposed column returns True immediately. Otherwise every non-disposed cell of
            ''' every tracked column, read row by row through CellCollection, is checked for the
            ''' table's current evaluation stamp. Cost grows with columns times rows.
            ''' </summary>
            Public Overrides Function HasEvaluatedItem() As Boolean
                For Each c As Column In lColumns
                    If (c.IsDisposed) Then Return True
                    For Each cll As Cell In c.Cells
                        If Not cll.IsDisposed Then
                            If cll.EvaluationStamp = Me.Table.evaluationStamp Then Return True
                        End If
                    Next
                Next
                Return False
            End Function
            ''' <summary>
            ''' Unsubscribes from the same table passed to the constructor. If no handler was
            ''' attached because the owner is in this table, RemoveHandler has nothing to remove.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                RemoveHandler Me.Table.RowsAddedOrRemoved, AddressOf Table_RowsAddedOrRemoved
                lColumns.Clear()
                lColumns = Nothing
            End Sub
        End Class
#End Region

#Region "DependencyCellInternal"
        ''' <summary>
        ''' Describes a reference from one cell to another cell of the same table. The target is
        ''' either a row/column offset from baseCell or a row offset plus a column name. These
        ''' objects are stored in the table's DependencyInternalCellManager.
        ''' </summary>
        Public Class DependencyCellInternal
            Inherits TableDependency

            Friend baseCell As Cell
            Friend columnName As String = ""
            ''' <summary>
            ''' If the referenced column is detetermined by lookup
            ''' based on columnname, columnIndex is the cached column
            ''' index. Otherwise, columnIndex is the column index.
            ''' </summary>
            Friend columnIndex As Integer
            ''' <summary>
            ''' Carries the caller's isOffset argument unchanged; rowIndex and columnIndex hold the
            ''' rowOffset and columnOffset values passed to CreateNew.
            ''' </summary>
            Friend isOffset As Boolean
            Friend rowIndex As Integer

            ''' <summary>
            ''' Creates the table's manager on first use, then adds a new dependency only if none
            ''' already exists for the same base cell and offsets. For example, a second call with
            ''' baseCell C, offsets (-1,0) adds nothing. The index form stores an empty columnName,
            ''' which DependencyExists uses to tell it apart from the name form.
            ''' </summary>
            Public Shared Sub CreateNew(tmx As MathExpression, tbl As Table, baseCell As Cell, rowOffset As Integer, columnOffset As Integer, isOffset As Boolean)
                If tbl.offsetDependencyManager Is Nothing Then tbl.offsetDependencyManager = New DependencyInternalCellManager(tbl)
                Dim dep As DependencyCellInternal = Nothing
                If Not tbl.offsetDependencyManager.DependencyExists(baseCell, rowOffset, columnOffset) Then
                    dep = New DependencyCellInternal(tmx, tbl)
                    dep.baseCell = baseCell
                    dep.rowIndex = rowOffset
                    dep.columnIndex = columnOffset
                    dep.columnName = ""
                    dep.isOffset = isOffset
                    tbl.offsetDependencyManager.Add(dep)
                End If
            End Sub
            ''' <summary>
            ''' Name-based form. columnIndex starts at 0 and columnName holds the lookup key, so an
            ''' entry for row offset 1 and column 'x' is never confused with an index entry (1,0).
            ''' </summary>
            Public Shared Sub CreateNew(tmx As MathExpression, tbl As Table, baseCell As Cell, rowOffset As Integer, columnName As String, isOffset As Boolean)
                If tbl.offsetDependencyManager Is Nothing Then tbl.offsetDependencyManager = New DependencyInternalCellManager(tbl)
                Dim dep As DependencyCellInternal = Nothing
                If Not tbl.offsetDependencyManager.DependencyExists(baseCell, rowOffset, columnName) Then
                    dep = New DependencyCellInternal(tmx, tbl)
                    dep.baseCell = baseCell
                    dep.rowIndex = rowOffset
                    dep.columnIndex = 0
                    dep.columnName = columnName
                    dep.isOffset = isOffset
                    tbl.offsetDependencyManager.Add(dep)
                End If
            End Sub
            ''' <summary>
            ''' While the manager is evaluating, the entry is left in place and deps is not changed.
            ''' Otherwise the entry is removed, and once the manager is empty it is disposed and
            ''' detached from the table, so the next CreateNew starts a fresh one.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                Dim mngr As DependencyInternalCellManager = Me.Table.offsetDependencyManager
                If mngr.IsEvaluating Then Exit Sub
                mngr.Remove(Me)
                If mngr.Count = 0 AndAlso Not mngr.IsEvaluating Then
                    Me.Table.offsetDependencyManager.Dispose()
                    Me.Table.offsetDependencyManager = Nothing
                End If
            End Sub
            Private Sub New(mx As MathExpression, tbl As Table)
                MyBase.New(mx, tbl)
            End Sub

            ''' <summary>
            ''' Always False: these dependencies never report an evaluated item through this check.
            ''' </summary>
            Public Overrides Function HasEvaluatedItem() As Boolean
                Return False
            End Function
            ''' <summary>
            ''' Gives the base cell position followed by the target. For a base cell at row 3,
            ''' column 2: the index form reads "cell (3,2) offset(-1,0)" and the name form reads
            ''' "cell (3,2) row offset -1,column name 'x'".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim returnString As String = "cell (" & baseCell.RowIndex.ToString & "," & baseCell.ColumnIndex.ToString & ") "
                If columnName = "" Then
                    returnString &= "offset(" & Me.rowIndex.ToString & "," & Me.columnIndex.ToString & ")"
                Else
                    returnString &= "row offset " & Me.rowIndex.ToString & ","
                    returnString &= "column name '" & Me.columnName & "'"
                End If
                Return returnString
            End Function
        End Class
#End Region

#Region "DependencyInternalCellManager"
        Partial Private Class DependencyInternalCellManager
            Implements IDisposable

            ''' <summary>
            ''' The deps list behind Count, Add and DependencyExists is declared in another part of
            ''' this partial class.
            ''' </summary>
            Private isDisposed As Boolean
            Private lIsEvaluating As Boolean
            Private isSortUpdated As Boolean
            Private table As Table

            Public ReadOnly Property Count() As Integer
                Get
                    Return deps.Count
                End Get
            End Property
            Public ReadOnly Property IsEvaluating() As Boolean
                Get
                    Return lIsEvaluating
                End Get
            End Property
            ''' <summary>
            ''' Clears isSortUpdated so that deps is marked as changed since its last sort.
            ''' </summary>
            Public Sub Add(d As DependencyCellInternal)
                deps.Add(d, False)
                isSortUpdated = False
            End Sub
            ''' <summary>
            ''' Linear scan. Only entries with an empty columnName can match, so name-based entries
            ''' never satisfy an index lookup even when their columnIndex is 0.
            ''' </summary>
            Public Function DependencyExists(baseCell As Cell, rowOffset As Integer, colOffset As Integer) As Boolean
                For Each dep As DependencyCellInternal In deps
                    If dep.baseCell Is baseCell AndAlso dep.columnName = "" AndAlso dep.columnIndex = colOffset AndAlso dep.rowIndex = rowOffset Then Return True
                Next
                Return False
            End Function
            ''' <summary>
            ''' Linear scan matching base cell by reference, column name by string equality and row
            ''' offset. Column indices are ignored.
            ''' </summary>
            Public Function DependencyExists(baseCell As Cell, rowOffset As Integer, colName As String) As Boolean
                For Each dep As DependencyCellInternal In deps
                    If dep.baseCell Is baseCell AndAlso dep.columnName = colName AndAlso dep.rowIndex = rowOffset Then Return True
                Next
                Return False
            End Function
        End Class
#End Region

#Region "DependencyColumnNameNotFound"
        ''' <summary>
        ''' This class manages a dependency that occurs when an expression references a column/range
        ''' that doesn't exist.
        ''' </summary>
        Public Class DependencyColumnNameNotFound
            Inherits TableDependency

            Private lColumnName As String
            ''' <summary>
            ''' Gets the column name referenced that doesn't exist
            ''' </summary>
            Public ReadOnly Property ColumnName As String
                Get
                    Return lColumnName
                End Get
            End Property
            ''' <summary>
            ''' Records the missing name on a new dependency for tmx. The name is set after
            ''' construction, so it is empty during the base constructor.
            ''' </summary>
            Public Shared Sub CreateNew(tmx As MathExpression, tbl As Table, columnName As String)
                Dim dep As New DependencyColumnNameNotFound(tmx, tbl)
                dep.lColumnName = columnName
            End Sub
            Private Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression, tbl)
            End Sub

            ''' <summary>
            ''' Resets the stored name to an empty string.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                lColumnName = ""
            End Sub
            ''' <summary>
            ''' Return true if the column name referenced is now defined
            ''' </summary>
            Public Overrides Function HasEvaluatedItem() As Boolean
                Return Me.Table.IsColumnSymbol(lColumnName)
            End Function
        End Class
#End Region

#Region "DependencyTableEvaluation"
        ''' <summary>
        ''' Ties an expression to the table's evaluation as a whole. HasEvaluatedItem is always
        ''' True, so any check of this dependency reports a change.
        ''' </summary>
        Public Class DependencyTableEvaluation
            Inherits TableDependency
            Public Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression, tbl)
            End Sub
            Protected Overrides Sub DisposeInternal()
            End Sub
            Public Overrides Function HasEvaluatedItem() As Boolean
                Return True
            End Function
        End Class
#End Region

#Region "DependencyTableSize"
        ''' <summary>
        ''' Watches either the row count or the column count of a table, chosen by watchRows.
        ''' </summary>
        Public Class DependencyTableSize
            Inherits TableDependency

            ''' <summary>
            ''' Snapshot of RowCount or ColumnCount taken in CreateNew. It is never refreshed, so
            ''' the comparison is always against the size at creation.
            ''' </summary>
            Private val As Integer
            Private watchRows As Boolean

            ''' <summary>
            ''' Captures the current size when the dependency is made. The public constructor alone
            ''' leaves val at 0 and watchRows False.
            ''' </summary>
            Public Shared Sub CreateNew(tmx As MathExpression, tbl As Table, watchRows As Boolean)
                Dim dep As New DependencyTableSize(tmx, tbl)
                dep.watchRows = watchRows
                If watchRows Then
                    dep.val = tbl.RowCount
                Else
                    dep.val = tbl.ColumnCount
                End If
            End Sub

            Protected Overrides Sub DisposeInternal()
            End Sub

            Public Sub New(ownerExpression As MathExpression, tbl As Table)
                MyBase.New(ownerExpression, tbl)
            End Sub
            ''' <summary>
            ''' True when the watched count differs from the snapshot. For example, created with
            ''' watchRows and 5 rows: after one row is added, 6 ≠ 5 returns True, and after adding
            ''' and removing one row it is False again.
            ''' </summary>
            Public Overrides Function HasEvaluatedItem() As Boolean
                Dim tbl As Table = Me.Table
                If watchRows Then
                    Return Not val = tbl.RowCount
                Else
                    Return Not val = tbl.ColumnCount
                End If
            End Function
        End Class
#End Region

#Region "ColumnRange"
        ''' <summary>
        ''' An inclusive run of columns between an anchor and a corner column, which may lie on
        ''' either side of it. Indices, descriptor and header bounds are cached by Layout and
        ''' recomputed whenever Corner changes.
        ''' </summary>
        Public Class ColumnRange
            Implements IEnumerable(Of Column)

            ''' <summary>
            ''' A single-column range. Setting Corner to the anchor triggers the first Layout,
            ''' because lCorner starts as Nothing.
            ''' </summary>
            Public Sub New(anchor As Column)
                lTable = anchor.Table
                lAnchor = anchor
                Me.Corner = anchor
            End Sub
            Public Sub New(anchor As Column, corner As Column)
                lTable = anchor.Table
                lAnchor = anchor
                Me.Corner = corner
            End Sub

            ''' <summary>
            ''' Builds a range from indices(0) to indices(1), rejecting only an upper index at or
            ''' past the column count. indices(0) is used as given, so it must already be a valid
            ''' column index.
            ''' </summary>
            Public Shared Function GetFromClippedIndices(tbl As Table, indices() As Integer, ByRef returnRange As ColumnRange, ByRef errMsg As String) As Boolean
                If indices(1) >= tbl.lColumns.Count Then
                    errMsg = "Index too large."
                    Return False
                End If
                returnRange = New ColumnRange(tbl.lColumns(indices(0)), tbl.lColumns(indices(1)))
                Return True
            End Function
            Public Function GetEnumerator() As IEnumerator(Of Column) Implements IEnumerable(Of Column).GetEnumerator
                Return New ColumnEnumerator(Me)
            End Function
            Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Return New ColumnEnumerator(Me)
            End Function

            ''' <summary>
            ''' Anchor stays fixed for the life of the range. Only the corner moves.
            ''' </summary>
            Private lAnchor As Column
            Private lBounds As RectangleF
            ''' <summary>
            ''' Filled only by LayoutFloating, from the columns' floating header bounds. It is kept
            ''' separately from lBounds.
            ''' </summary>
            Private lBoundsFloating As RectangleF
            Private lCorner As Column
            Private lDescriptor As DescriptorEnum
            Private lIndexLeft As Integer
            Private lIndexRight As Integer
            Private lTable As Table

            ''' <summary>
            ''' Single is 3, which includes the Multiple bit (1). A bitwise test for Multiple is
            ''' true for both values, and only an equality test separates them.
            ''' </summary>
            Public Enum DescriptorEnum
                None
                Multiple = 1
                [Single] = Multiple Or 2
            End Enum

            Public ReadOnly Property Anchor() As Column
                Get
                    Return lAnchor
                End Get
            End Property
            Public ReadOnly Property Bounds() As RectangleF
                Get
                    Return lBounds
                End Get
            End Property
            Public ReadOnly Property BoundsFloating() As RectangleF
                Get
                    Return lBoundsFloating
                End Get
            End Property
            ''' <summary>
            ''' Inclusive width. For example, IndexLeft 2 and IndexRight 4 give 3 columns.
            ''' </summary>
            Public ReadOnly Property Count() As Integer
                Get
                    Return lIndexRight - lIndexLeft + 1
                End Get
            End Property
            ''' <summary>
            ''' Assigning Nothing snaps the corner back to the anchor, giving a single-column range.
            ''' Assigning the current corner exits without another Layout.
            ''' </summary>
            Public Property Corner() As Column
                Get
                    Return lCorner
                End Get
                Set(value As Column)
                    If value Is lCorner Then Exit Property
                    If value Is Nothing Then value = lAnchor
                    lCorner = value
                    Layout(Me)
                End Set
            End Property
            ''' <summary>
            ''' Orders the anchor and corner indices into left and right, and takes the union of the
            ''' two header rectangles. For example, anchor header X=100 width 50 and corner header
            ''' X=20 width 40 give X=20 and Width=150-20=130. Both columns' lIndex and lHeaderBounds
            ''' must be current before this runs.
            ''' </summary>
            Friend Shared Sub Layout(rng As ColumnRange)
                Dim anchorColumn As Column = rng.lAnchor
                Dim cornerColumn As Column = rng.lCorner
                rng.lIndexLeft = Math.Min(anchorColumn.lIndex, cornerColumn.lIndex)
                rng.lIndexRight = Math.Max(anchorColumn.lIndex, cornerColumn.lIndex)
                If anchorColumn Is cornerColumn Then rng.lDescriptor = DescriptorEnum.Single Else rng.lDescriptor = DescriptorEnum.Multiple
                rng.lBounds.X = Math.Min(anchorColumn.lHeaderBounds.X, cornerColumn.lHeaderBounds.X)
                rng.lBounds.Y = Math.Min(anchorColumn.lHeaderBounds.Y, cornerColumn.lHeaderBounds.Y)
                rng.lBounds.Width = Math.Max(anchorColumn.lHeaderBounds.Right, cornerColumn.lHeaderBounds.Right) - rng.lBounds.X
                rng.lBounds.Height = Math.Max(anchorColumn.lHeaderBounds.Bottom, cornerColumn.lHeaderBounds.Bottom) - rng.lBounds.Y
            End Sub
            ''' <summary>
            ''' Same rectangle union as Layout, but from the floating header bounds. Indices and
            ''' descriptor are not touched.
            ''' </summary>
            Friend Shared Sub LayoutFloating(rng As ColumnRange)
                Dim anchorColumn As Column = rng.lAnchor
                Dim cornerColumn As Column = rng.lCorner
                rng.lBoundsFloating.X = Math.Min(anchorColumn.lHeaderBoundsFloating.X, cornerColumn.lHeaderBoundsFloating.X)
                rng.lBoundsFloating.Y = Math.Min(anchorColumn.lHeaderBoundsFloating.Y, cornerColumn.lHeaderBoundsFloating.Y)
                rng.lBoundsFloating.Width = Math.Max(anchorColumn.lHeaderBoundsFloating.Right, cornerColumn.lHeaderBoundsFloating.Right) - rng.lBoundsFloating.X
                rng.lBoundsFloating.Height = Math.Max(anchorColumn.lHeaderBoundsFloating.Bottom, cornerColumn.lHeaderBoundsFloating.Bottom) - rng.lBoundsFloating.Y
            End Sub

            ''' <summary>
            ''' Inclusive on both ends: range 2:4 contains 2, 3 and 4 and rejects 1 and 5.
            ''' </summary>
            Public Shared Function Contains(rng As ColumnRange, index As Integer) As Boolean
                If index < rng.lIndexLeft OrElse index > rng.lIndexRight Then Return False
                Return True
            End Function
            ''' <summary>
            ''' Compares only the left and right indices, not the table or which end is the anchor.
            ''' Anchor 5 with corner 2 equals anchor 2 with corner 5.
            ''' </summary>
            Public Shared Operator =(rng0 As ColumnRange, rng1 As ColumnRange) As Boolean
                If rng0.lIndexRight <> rng1.lIndexRight Then Return False
                If rng0.lIndexLeft <> rng1.lIndexLeft Then Return False
                Return True
            End Operator
            ''' <summary>
            ''' Exact negation of the = operator: unequal when either end index differs.
            ''' </summary>
            Public Shared Operator <>(rng0 As ColumnRange, rng1 As ColumnRange) As Boolean
                If rng0.lIndexRight = rng1.lIndexRight Then
                    If rng0.lIndexLeft = rng1.lIndexLeft Then
                        Return False
                    End If
                End If
                Return True
            End Operator
            Public ReadOnly Property Descriptor() As DescriptorEnum
                Get
                    Return lDescriptor
                End Get
            End Property

            Public ReadOnly Property IndexLeft() As Integer
                Get
                    Return lIndexLeft
                End Get
            End Property
            Public ReadOnly Property IndexRight() As Integer
                Get
                    Return lIndexRight
                End Get
            End Property
            ''' <summary>
            ''' The index is relative to the left edge: Item(0) is the column at IndexLeft. No check
            ''' against Count is made.
            ''' </summary>
            Default Public ReadOnly Property Item(index As Integer) As Column
                Get
                    Return lTable.lColumns(lIndexLeft + index)
                End Get
            End Property
            Public ReadOnly Property Table() As Table
                Get
                    Return lTable
                End Get
            End Property
            Public Overrides Function ToString() As String
                Return Me.IndexLeft.ToString & ":" & Me.IndexRight.ToString
            End Function

            ''' <summary>
            ''' Walks the columns from IndexLeft to IndexRight through the table's public Columns
            ''' list, reading the range's current indices on each step.
            ''' </summary>
            Public Class ColumnEnumerator
                Implements IEnumerator(Of Column)

                Private colRange As ColumnRange
                ''' <summary>
                ''' -1 marks an enumerator that has not started. The first MoveNext jumps straight
                ''' to IndexLeft.
                ''' </summary>
                Private j As Integer = -1
                Private disposedValue As Boolean

                Public ReadOnly Property Current() As Column Implements IEnumerator(Of Column).Current
                    Get
                        Return colRange.lTable.Columns(j)
                    End Get
                End Property
                Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
                    Get
                        Return colRange.lTable.Columns(j)
                    End Get
                End Property

                ''' <summary>
                ''' The first call positions on IndexLeft and returns True. Each later call moves
                ''' right until IndexRight is reached. For range 2:4 the sequence is 2, 3, 4, then
                ''' False.
                ''' </summary>
                Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                    If j = -1 Then
                        Reset()
                        Return True
                    End If
                    If j = colRange.lIndexRight Then Return False
                    j += 1
                    Return True
                End Function
                Public Sub New(rng As ColumnRange)
                    colRange = rng
                End Sub

                Public Sub Reset() Implements IEnumerator.Reset
                    j = colRange.lIndexLeft
                End Sub

                Protected Overridable Sub Dispose(disposing As Boolean)
                    If Me.disposedValue Then Exit Sub
                    Me.disposedValue = True
                End Sub

                Public Sub Dispose() Implements IDisposable.Dispose
                    Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub
            End Class
        End Class
#End Region

#Region "ColumnRangeSelection"
        ''' <summary>
        ''' The column-header selection of a table, kept as ordered ranges. Adding a range also
        ''' switches the table into column-header mode, sets its active item and raises
        ''' SelectionChanged.
        ''' </summary>
        Public Class ColumnRangeSelection
            Implements IEnumerable(Of ColumnRange)

            Private ranges As List(Of ColumnRange)
            Private parentTable As Table
            Public Sub New(tbl As Table)
                ranges = New List(Of ColumnRange)()
                parentTable = tbl
            End Sub
            ''' <summary>
            ''' Wraps from the last range to the first. A range not in the list gets IndexOf -1,
            ''' which also yields ranges(0). At least one range must be present.
            ''' </summary>
            Public Function CycleToNext(rng As ColumnRange) As ColumnRange
                Dim i As Integer = ranges.IndexOf(rng)
                If i + 1 < ranges.Count Then
                    Return ranges(i + 1)
                Else
                    Return ranges(0)
                End If
            End Function
            ''' <summary>
            ''' Wraps from the first range to the last. An unknown range gives index -2, which also
            ''' yields Last.
            ''' </summary>
            Public Function CycleToPrevious(rng As ColumnRange) As ColumnRange
                Dim i As Integer = ranges.IndexOf(rng)
                If i - 1 >= 0 Then
                    Return ranges(i - 1)
                Else
                    Return ranges.Last()
                End If
            End Function
            Public Sub Add(rng As ColumnRange)
                Me.AddInternal(rng, False)
            End Sub
            ''' <summary>
            ''' Does nothing while the table ignores selection requests. The first range added when
            ''' the table is not in column-header mode, or any ReplaceWith, clears the whole table
            ''' selection first and makes the range's leftmost column the active item. Later Add
            ''' calls append to the existing ranges.
            ''' </summary>
            Private Sub AddInternal(rng As ColumnRange, replaceExisting As Boolean)
                If parentTable.ignoreSelectionRequest Then Exit Sub
                ' Identical spans are filtered only when the table is already in column-header
                ' selection. ReplaceWith skips this check.
                If parentTable.lSelectionDescriptor = SelectionDescriptorEnum.ColumnHeader AndAlso Not replaceExisting Then
                    For Each r As ColumnRange In Me.ranges
                        If rng = r Then Exit Sub
                    Next
                End If
                If parentTable.lSelectionDescriptor <> SelectionDescriptorEnum.ColumnHeader OrElse replaceExisting Then
                    parentTable.ClearSelection()
                    parentTable.lActiveItem = parentTable.Columns(rng.IndexLeft)
                    parentTable.lSelectionDescriptor = SelectionDescriptorEnum.ColumnHeader
                End If
                ranges.Add(rng, False)
                ' The selection nub is detached from any range after every change, before
                ' listeners are notified.
                parentTable.lSelectionNub.BoundRange = Nothing
                parentTable.OnSelectionChanged(New EventArgs)
            End Sub
            ''' <summary>
            ''' Empties the list only. The selection descriptor is not reset and no SelectionChanged
            ''' event is raised here.
            ''' </summary>
            Friend Sub Clear()
                ranges.Clear()
            End Sub
            ''' <summary>
            ''' True if any stored range covers the column's current Index, using
            ''' ColumnRange.Contains's inclusive bounds.
            ''' </summary>
            Public Function Contains(c As Column) As Boolean
                Dim i As Integer = c.Index
                For Each rng As ColumnRange In ranges
                    If ColumnRange.Contains(rng, i) Then Return True
                Next
                Return False
            End Function
            ''' <summary>
            ''' Returns the first range in insertion order that covers the column, or Nothing if
            ''' none does. With overlapping ranges the earliest one wins.
            ''' </summary>
            Public Function GetContainingRange(c As Column) As ColumnRange
                Dim index As Integer = c.Index
                For Each r As ColumnRange In ranges
                    If ColumnRange.Contains(r, index) Then Return r
                Next
                Return Nothing
            End Function
            Public Function GetEnumerator() As IEnumerator(Of ColumnRange) Implements IEnumerable(Of ColumnRange).GetEnumerator
                Return ranges.GetEnumerator
            End Function
            Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Return ranges.GetEnumerator
            End Function
            Public Function IndexOf(rng As ColumnRange) As Integer
                Return ranges.IndexOf(rng)
            End Function
            Public Function Last() As ColumnRange
                Return ranges.Last
            End Function
            Public ReadOnly Property Count() As Integer
                Get
                    Return ranges.Count
                End Get
            End Property
            ''' <summary>
            ''' True only for exactly one range whose anchor and corner are the same column.
            ''' </summary>
            Public ReadOnly Property IsSingleColumnSelected() As Boolean
                Get
                    If Me.ranges.Count <> 1 Then Return False
                    If Me.ranges(0).Descriptor <> ColumnRange.DescriptorEnum.Single Then Return False
                    Return True
                End Get
            End Property
            Default Public ReadOnly Property Item(index As Integer) As ColumnRange
                Get
                    Return ranges(index)
                End Get
            End Property
            ''' <summary>
            ''' Refuses with an exception while selection requests are ignored. Removing the final
            ''' range returns the table to SelectionDescriptorEnum.None, and SelectionChanged is
            ''' raised in every case.
            ''' </summary>
            Public Function Pop() As ColumnRange
                If parentTable.ignoreSelectionRequest Then Throw New Exception
                Dim r As ColumnRange = ranges.Pop
                If Me.Count = 0 Then
                    parentTable.lSelectionDescriptor = SelectionDescriptorEnum.None
                End If
                parentTable.OnSelectionChanged(New EventArgs)
                Return r
            End Function
            ''' <summary>
            ''' Same as Add, but always clears the existing selection first and skips the
            ''' duplicate-span filter.
            ''' </summary>
            Public Sub ReplaceWith(rng As ColumnRange)
                Me.AddInternal(rng, True)
            End Sub
        End Class
#End Region
#End Region

        Partial Public Class Column
            Implements ITableItem

            Public Enum DescriptorEnum
                None
                Expression
                SymbolExpressionDefined
                SymbolGlobalDefined
                SymbolCellDefined
                Text
            End Enum

            Friend Enum HeaderDisplayOptionEnum
                Expression
                Symbol
                TextRenderer
                Hidden
            End Enum

            ''' <summary>
            ''' Applies the table's font family and size to the header expression, and to the RQV
            ''' expression only when one exists. The text renderer gets the table's italic default
            ''' font.
            ''' </summary>
            Friend Shared Sub SetFont(col As Column)
                col.lHeaderExpression.SetFont(col.lTable.lFontFamily, col.lTable.lFontSize)
                If col.lRQVExpression IsNot Nothing Then col.lRQVExpression.SetFont(col.lTable.lFontFamily, col.lTable.lFontSize)
                col.textRenderer.BaseFont = col.lTable.GetFont(0, FontContextEnum.Default Or FontContextEnum.Italic)
            End Sub

            Public Overrides Function ToString() As String
                Return lTable.ToString & "Column " & lIndex.ToString & ": " & lText
            End Function

            ''' <summary>
            ''' index selects a contour slot and must be within contourExpressions, whose length
            ''' SyncContourExpressionCount keeps equal to the gradient's count. An empty slot reads
            ''' as "".
            ''' </summary>
            Public Property ContourExpressionString(index As Integer) As String
                Get
                    If contourExpressions(index) Is Nothing Then Return ""
                    Return contourExpressions(index).InputString
                End Get
                Set(value As String)
                    ' Every write requires the table to be open for editing, including writes that
                    ' change nothing.
                    If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                    ' An empty string removes the expression: it is detached from the table's
                    ' expression system, the slot is set to Nothing, and the table is told
                    ' evaluation is outdated. Clearing an already empty slot does nothing.
                    If value = "" Then
                        If contourExpressions(index) IsNot Nothing Then
                            MathExpression.SetExpressionSystem(contourExpressions(index), Nothing, ExpressionSystemMemberTypeEnum.None)
                            contourExpressions(index) = Nothing
                            lTable.NotifyEvaluationOutdated(Me, False)
                        End If
                    Else
                        ' A new expression is attached to the table as a Persistent member before
                        ' its input is set. The outdated notice is sent only when the text
                        ' actually differs, so rewriting the same text does not invalidate
                        ' anything.
                        If contourExpressions(index) Is Nothing Then
                            contourExpressions(index) = New tblMathExpression(Me.Table)
                            MathExpression.SetExpressionSystem(contourExpressions(index), lTable, ExpressionSystemMemberTypeEnum.Persistent)
                        End If
                        If contourExpressions(index).InputString <> value Then
                            lTable.NotifyEvaluationOutdated(Me, False)
                            contourExpressions(index).InputString = value
                        End If
                    End If
                End Set
            End Property

#Region "HasContour"
            Public ReadOnly Property HasContour() As Boolean
                Get
                    Return lHasContour
                End Get
            End Property
#End Region

#Region "EvaluateContours"
            ''' <summary>
            ''' Rebuilds this column's contour thresholds. Every slot must hold an expression that
            ''' evaluates to a number, and the values, converted to one unit, must strictly
            ''' increase. Any failure returns with lHasContour False and the gradient unchanged.
            ''' </summary>
            Private Shared Sub EvaluateContours(col As Column)
                Dim rowIndependent As Boolean = True
                Dim i As Integer
                ' The first pass stops at any empty slot and also invalidates each row-dependent
                ' expression, so its next Evaluate is recalculated.
                For Each e As tblMathExpression In col.contourExpressions
                    If e Is Nothing Then
                        col.lHasContour = False
                        Exit Sub
                    ElseIf e.IsRowIndependent = False Then
                        rowIndependent = False
                        MathExpression.InvalidateEvaluation(e)
                    End If
                Next
                ' Cached thresholds are kept only when every expression is row-independent and the
                ' last rebuild succeeded. Otherwise they are recomputed from scratch.
                If rowIndependent AndAlso col.lHasContour Then Exit Sub
                col.lHasContour = False
                col.contourUnits = Nothing
                Dim mn(col.contourExpressions.Count - 1) As Double
                For i = 0 To col.contourExpressions.Count - 1
                    Dim e As tblMathExpression = col.contourExpressions(i)
                    If Not e.Evaluate Then Exit Sub
                    If e.Value.ValueType <> ValueTypeEnum.Number Then Exit Sub
                    ' The first value carrying units sets contourUnits, and later values are
                    ' converted into it. For example, 0 m, 100 cm and 2 m become 0, 1 and 2 in
                    ' metres.
                    If col.contourUnits Is Nothing AndAlso e.Value.Units IsNot Nothing Then col.contourUnits = e.Value.Units
                    If Not Units.TryConvert(e.Value.Number, e.Value.Units, col.contourUnits, mn(i)) Then Exit Sub
                    ' Strict increase is required: 0, 1, 1 fails at the third value because 1 >=
                    ' 1.
                    If i > 0 Then
                        If mn(i - 1) >= mn(i) Then Exit Sub
                    End If
                Next
                'convert all contour values to consistent units, column.ContourUnits
                If col.lTable.lContourGradient.ContainsKey(col) Then
                    col.lTable.lContourGradient.ContourValues(col) = mn
                Else
                    col.lTable.lContourGradient.AddContourValues(col, mn)
                End If
                col.lHasContour = True
            End Sub
#End Region

            ''' <summary>
            ''' Returns False and leaves retColor unchanged when there is no valid contour, the
            ''' value is not a number, or its units cannot be converted to contourUnits. Otherwise
            ''' the gradient interpolates a color at the converted value.
            ''' </summary>
            Friend Shared Function GetContourColor(col As Column, value As GeneralValue, ByRef retColor As Color) As Boolean
                If Not col.lHasContour Then Return False
                If value.ValueType <> ValueTypeEnum.Number Then Return False
                Dim contourValue As Double
                If Not Units.TryConvert(value.Number, value.Units, col.contourUnits, contourValue) Then Return False
                retColor = col.lTable.lContourGradient.GetInterpolatedColor(col, contourValue)
                Return True
            End Function

            ''' <summary>
            ''' Clearing the flag alone is enough to force the next EvaluateContours to rebuild,
            ''' because its early exit requires lHasContour to be True.
            ''' </summary>
            Friend Shared Sub InvalidateContourEvaluation(col As Column)
                col.lHasContour = False
            End Sub

            ''' <summary>
            ''' Makes the slot count equal the table gradient's count. For example, 5 slots against
            ''' 3 gradient stops removes the last two, detaching each existing expression. 3 slots
            ''' against 5 adds two empty slots, which keep lHasContour False until they are filled.
            ''' </summary>
            Public Shared Sub SyncContourExpressionCount(col As Column)
                If col.contourExpressions.Count > col.Table.ContourGradient.Count Then
                    Do While col.contourExpressions.Count > col.Table.ContourGradient.Count
                        Dim e As tblMathExpression = col.contourExpressions(col.contourExpressions.Count - 1)
                        If e IsNot Nothing Then MathExpression.SetExpressionSystem(e, Nothing, ExpressionSystemMemberTypeEnum.None)
                        col.contourExpressions.Pop()
                    Loop
                ElseIf col.contourExpressions.Count < col.Table.ContourGradient.Count Then
                    Do While col.contourExpressions.Count < col.Table.ContourGradient.Count
                        col.contourExpressions.Add(Nothing, False)
                    Loop
                End If
            End Sub

            ''' <summary>
            ''' A view over one column's cells with no storage of its own. Each access indexes a
            ''' row's lCells at the column's lIndex, so it always reflects the current rows.
            ''' </summary>
            Public Class CellCollection
                Implements IEnumerable(Of Cell)

                Private parentColumn As Column
                Friend Sub New(col As Column)
                    Me.parentColumn = col
                End Sub

                Public Function GetEnumerator() As IEnumerator(Of Cell) Implements IEnumerable(Of Cell).GetEnumerator
                    Return New CellEnumerator(Me.parentColumn)
                End Function
                Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                    Return New CellEnumerator(Me.parentColumn)
                End Function

                ''' <summary>
                ''' index is a row index into the table's lRows, not a position within any range.
                ''' </summary>
                Default Public ReadOnly Property Item(index As Integer) As Cell
                    Get
                        Return parentColumn.lTable.lRows(index).lCells(parentColumn.lIndex)
                    End Get
                End Property
                ''' <summary>
                ''' Walks the rows from the first to the last, reading lRows.Count on every step, so
                ''' rows added or removed during enumeration change what is visited.
                ''' </summary>
                Private Class CellEnumerator
                    Implements IEnumerator(Of Cell)

                    Private parentColumn As Column
                    Private currentRowIndex As Integer = -1
                    Private isDisposed As Boolean

                    ''' <summary>
                    ''' Returns Nothing before the first MoveNext and after enumeration ends,
                    ''' because currentRowIndex is -1 then.
                    ''' </summary>
                    Public ReadOnly Property Current() As Cell Implements IEnumerator(Of Cell).Current
                        Get
                            If currentRowIndex = -1 Then Return Nothing
                            Return parentColumn.lTable.lRows(currentRowIndex).lCells(parentColumn.lIndex)
                        End Get
                    End Property
                    Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
                        Get
                            If currentRowIndex = -1 Then Return Nothing
                            ' Goes through the row's default indexer instead of lCells directly.
                            Return parentColumn.lTable.lRows(currentRowIndex)(parentColumn.lIndex)
                        End Get
                    End Property

                    ''' <summary>
                    ''' Past the last row, the position returns to -1. A finished enumerator
                    ''' therefore reports Current as Nothing and would start again from row 0 on a
                    ''' further MoveNext.
                    ''' </summary>
                    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                        If currentRowIndex + 1 < parentColumn.lTable.lRows.Count Then
                            currentRowIndex += 1
                            Return True
                        Else
                            currentRowIndex = -1
                            Return False
                        End If
                    End Function
                    Public Sub New(parent As Column)
                        parentColumn = parent
                    End Sub

                    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                        currentRowIndex = -1
                    End Sub

                    Protected Overridable Sub Dispose(disposing As Boolean)
                        If Me.isDisposed Then Exit Sub
                        Me.isDisposed = True
                    End Sub

                    Public Sub Dispose() Implements IDisposable.Dispose
                        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                        Dispose(True)
                        GC.SuppressFinalize(Me)
                    End Sub
                End Class

            End Class
            ''' <summary>
            ''' Header expression of a column. It keeps its dependencies while the parent column's
            ''' ignoreClearDependencies flag is set.
            ''' </summary>
            Public Class hdrMathExpression
                Inherits tblMathExpression
                Private parentColumn As Column
                Public Sub New(col As Column)
                    MyBase.New(col)
                    Me.parentColumn = col
                End Sub
                ''' <summary>
                ''' When the flag is set, the base clearing step is skipped entirely and the
                ''' existing dependency list stays as it was.
                ''' </summary>
                Protected Overrides Sub ClearDependencies()
                    If parentColumn.ignoreClearDependencies Then Exit Sub
                    MyBase.ClearDependencies()
                End Sub
            End Class
        End Class
    End Class
End Namespace
