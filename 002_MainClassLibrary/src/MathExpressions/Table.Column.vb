' Represents one column of a table: it turns the header text into a header expression, an optional
' second expression after "->" and, where the header names a symbol, a link to that symbol's
' definition. Parse sets the descriptor, which decides whether the column's cells define the
' symbol, the header expression defines it, a global definition supplies it, or the header is a
' plain expression or text. SetDescriptor and ClearParsedData keep the symbol's assigning
' expressions, the column's place in the assigningColumns list and the table's registries in step
' with that descriptor. During evaluation the table steps EvaluatingRowIndex through the rows, and
' each step invalidates or pushes values for the current row. Setters that change layout or
' parsing throw unless the table is open for editing.
Namespace MathExpressions
Partial Public Class Table
    Implements Table.ITableItem

    Partial Public Class Column
        Implements Table.ITableItem

        ''' <summary>
        ''' Starts True and is only ever cleared in this class, once a row's value turns out not to
        ''' be a plain unitless number.
        ''' </summary>
        Private lAllCellsNumbers As Boolean = True

        ''' <summary>
        ''' Cells of this column, one per row; the collection keeps a reference back to this column.
        ''' </summary>
        Private lCells As New CellCollection(Me)

        ''' <summary>
        ''' How the header relates to its cells and symbol; change it only through SetDescriptor so
        ''' the symbol registrations follow.
        ''' </summary>
        Private lDescriptor As DescriptorEnum

        Private lEvaluatingCell As Cell

        ''' <summary>
        ''' -1 means no row is being evaluated and EvaluatingCell is Nothing.
        ''' </summary>
        Private lEvaluatingRowIndex As Integer = -1

        ''' <summary>
        ''' For SymbolCellDefined and Text columns, SetDescriptor registers this constant as an
        ''' assigning expression of the column's symbol, and EvaluatingRowIndex updates it from the
        ''' current row's cell value.
        ''' </summary>
        Friend constEx As New ConstantExpression(GeneralValue.GetNew(0))

        ''' <summary>
        ''' Holds dimensional info for rendering and hit-testing on the column-header bar.
        ''' </summary>
        ''' <remarks></remarks>
        Friend lHeaderBounds As RectangleF

        ''' <summary>
        ''' Second header rectangle, exposed through HeaderBoundsFloating; Bounds returns
        ''' lHeaderBounds instead.
        ''' </summary>
        Friend lHeaderBoundsFloating As RectangleF

        ''' <summary>
        ''' Holds the column-header display option for rendering.
        ''' </summary>
        ''' <remarks></remarks>
        Private lHeaderDisplayOption As HeaderDisplayOptionEnum

        ''' <summary>
        ''' Parsed form of the header text, except any part split off into lRQVExpression; it stays
        ''' joined to the table's expression system until Dispose.
        ''' </summary>
        Private lHeaderExpression As hdrMathExpression

        ''' <summary>
        ''' Held True only while the EvaluatingRowIndex setter is invalidating expressions for a new
        ''' row.
        ''' </summary>
        Friend ignoreClearDependencies As Boolean

        ''' <summary>
        ''' Position of the column in the table, used to pick this column's cell out of each row.
        ''' </summary>
        Friend lIndex As Integer = -1

        Private lIsDisposed As Boolean

        ''' <summary>
        ''' True only inside Dispose, so that the SetDescriptor call made by ClearParsedData skips
        ''' updating cells and notifying the table.
        ''' </summary>
        Private isDisposing As Boolean

        'Indicates the validity of the current evaluation.
        Private lIsEvaluated As Boolean

        Private lIsHidden As Boolean

        ''' <summary>
        ''' Friend flag set outside this class; nothing here reads it.
        ''' </summary>
        Friend isEveryCellInvalidated As Boolean

        ''' <summary>
        ''' When True, the column keeps defining its symbol from its cells even if a global
        ''' assignment for the symbol exists.
        ''' </summary>
        Private lOverrideGlobalSymbol As Boolean

        ''' <summary>
        ''' Key under which the column sits in the table's column registry: the symbol name if the
        ''' header has one, otherwise the header text; "" when unregistered.
        ''' </summary>
        Private lRegistryName As String = ""

        Private lRenderTextMode As RenderTextModeEnum = RenderTextModeEnum.IgnoreSpecialChars

        ''' <summary>
        ''' Expression taken from the text after "-&gt;" in the header; Nothing when the header has
        ''' no such part or the column is a text column.
        ''' </summary>
        Private lRQVExpression As tblMathExpression

        Private lShowFormulas As Boolean

        ''' <summary>
        ''' Symbol definition named by the header, or Nothing for plain expressions and text without
        ''' a symbol.
        ''' </summary>
        Private lSymbolDef As tblSymbolDefinition

        Private lTable As Table

        Private lText As String = ""

        Friend textRenderer As MainClassLibrary.TextRenderer

        ''' <summary>
        ''' Captures everything after the first "-&gt;" as group r.
        ''' </summary>
        Private Const rqvPtrn As String = "-\>(?<r>.*)"
        ''' <summary>
        ''' Like rqvPtrn but also splits off a trailing "//" comment as group c; because r is greedy
        ''' the split happens at the last "//", e.g. "x-&gt;a+1//note" gives r "a+1" and c "note".
        ''' </summary>
        Private Const rqvPtrnWithComment As String = "-\>(?<r>.*)//(?<c>.*)"

        ''' <summary>
        ''' "OK" after a successful Parse, otherwise the reason parsing stopped; "" after
        ''' ClearParsedData.
        ''' </summary>
        Private lValidationLog As String

        Friend lWidth As Single

        ''' <summary>
        ''' Width set by the user; IsWidthUI counts it only for text columns.
        ''' </summary>
        Private lWidthUI As Single
        Private contourExpressions As New List(Of tblMathExpression)
        Private contourUnits As Units
        Private lHasContour As Boolean


        Friend Property AllCellsNumbers() As Boolean
            Get
                Return lAllCellsNumbers
            End Get
            Set(ByVal value As Boolean)
                lAllCellsNumbers = value
            End Set
        End Property

        Public ReadOnly Property Cells() As CellCollection
            Get
                Return lCells
            End Get
        End Property

        ''' <summary>
        ''' The index is a row index; the result is that row's cell at this column's position.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Cell
            Get
                Return lTable.lRows(index).lCells(lIndex)
            End Get
        End Property

        Public ReadOnly Property Descriptor() As DescriptorEnum
            Get
                Return lDescriptor
            End Get
        End Property

        Public ReadOnly Property EvaluatingCell() As Cell
            Get
                Return lEvaluatingCell
            End Get
        End Property

        ''' <summary>
        ''' Moves evaluation to another row and invalidates or refreshes whatever depends on the
        ''' row, so the next evaluation reads the new row's values.
        ''' </summary>
        Friend Property EvaluatingRowIndex() As Integer
            Get
                Return lEvaluatingRowIndex
            End Get
            Set(ByVal value As Integer)
                ' Setting the same row again does nothing, so invalidation runs once per row
                ' change.
                If lEvaluatingRowIndex = value Then Exit Property
                ignoreClearDependencies = True
                lEvaluatingRowIndex = value
                ' The previous cell is kept to tell the first row (old cell Nothing) apart from
                ' later ones.
                Dim oldCell = lEvaluatingCell
                If value = -1 Then
                    lEvaluatingCell = Nothing
                Else
                    lEvaluatingCell = lTable.lRows(value).lCells(lIndex)
                End If

                'reevaluate the contours in each iteration.
                EvaluateContours(Me)

                ' The "->" expression needs recomputing only if it depends on the row.
                If lRQVExpression IsNot Nothing AndAlso Not lRQVExpression.IsRowIndependent Then MathExpression.InvalidateEvaluation(lRQVExpression)

                ' Without a symbol, only the header expression (Expression columns) or the cell's
                ' own expression (plain columns) can depend on the row.
                If lSymbolDef Is Nothing Then
                    Select Case lDescriptor
                        Case DescriptorEnum.Expression
                            If lEvaluatingCell IsNot Nothing Then
                                If Not lHeaderExpression.IsRowIndependent Then
                                    MathExpression.InvalidateEvaluation(lHeaderExpression)
                                End If
                            End If
                        Case DescriptorEnum.None
                            If lEvaluatingCell IsNot Nothing Then
                                If lEvaluatingCell.Descriptor = Cell.DescriptorEnum.Expression Then
                                    If Not lEvaluatingCell.Expression.IsRowIndependent Then
                                        Cell.InvalidateEvaluation(lEvaluatingCell)
                                    End If
                                End If
                            End If
                    End Select
                Else
                    Select Case lDescriptor
                        ' Cell-defined and text symbols take their value from the current cell;
                        ' the symbol definition is invalidated on every row change except the step
                        ' from no row to the first row.
                        Case DescriptorEnum.SymbolCellDefined,
                                             DescriptorEnum.Text
                            If lEvaluatingCell IsNot Nothing Then
                                If oldCell IsNot Nothing Then
                                    SymbolDefinition.InvalidateEvaluation(lSymbolDef)
                                End If
                                If lEvaluatingCell.IsEvaluated Then
                                    ' GeneralValue.Assign links the cell's value with
                                    ' constEx.Value, the assigning expression registered for this
                                    ' symbol in SetDescriptor, so the symbol sees the current
                                    ' row's value.
                                    GeneralValue.Assign(lEvaluatingCell.Value, constEx.Value)
                                    ' A non-number or a value with units clears the all-numbers
                                    ' flag on both this column and the cell's row; nothing here
                                    ' sets it back.
                                    If lEvaluatingCell.Value.ValueType <> ValueTypeEnum.Number OrElse lEvaluatingCell.Value.Units IsNot Nothing Then
                                        AllCellsNumbers = False
                                        lEvaluatingCell.Row.AllCellsNumbers = False
                                    End If
                                End If
                            End If
                        ' The header assignment's result is stored in the cell; a valid result is
                        ' pushed quietly into the header expression and symbol, while a missing or
                        ' erroneous one invalidates both.
                        Case DescriptorEnum.SymbolExpressionDefined
                            If lEvaluatingCell IsNot Nothing Then
                                If lEvaluatingCell.IsEvaluated AndAlso Not lEvaluatingCell.Value.HasError Then
                                    tblMathExpression.SetValueQuietly(lHeaderExpression, lEvaluatingCell.Value)
                                    tblSymbolDefinition.SetValueQuietly(lSymbolDef, lEvaluatingCell.Value)
                                Else
                                    tblSymbolDefinition.InvalidateEvaluation(lSymbolDef)
                                    MathExpression.InvalidateEvaluation(lHeaderExpression)
                                End If
                            End If
                        ' For globally defined symbols the symbol is invalidated, along with the
                        ' table's hosted assigning expression for it when that expression is a
                        ' MathExpression.
                        Case DescriptorEnum.SymbolGlobalDefined
                            If lEvaluatingCell IsNot Nothing Then
                                tblSymbolDefinition.InvalidateEvaluation(lSymbolDef)
                                If lTable.symbolsHostedAssigningExpressions.ContainsKey(lSymbolDef) Then
                                    Dim lhs = lTable.symbolsHostedAssigningExpressions(lSymbolDef)
                                    If lhs.ExpressionType = ExpressionTypeEnum.MathExpression Then
                                        MathExpression.InvalidateEvaluation(lhs)
                                    End If
                                End If
                            End If
                    End Select
                End If
                ' Reset only at the end, after all invalidation for the new row has run.
                ignoreClearDependencies = False
            End Set
        End Property

        Public ReadOnly Property Bounds() As RectangleF Implements ITableItem.Bounds
            Get
                Return lHeaderBounds
            End Get
        End Property


        Public ReadOnly Property HeaderBoundsFloating() As RectangleF
            Get
                Return lHeaderBoundsFloating
            End Get
        End Property

        Public ReadOnly Property HeaderExpression() As hdrMathExpression
            Get
                Return lHeaderExpression
            End Get
        End Property

        Public ReadOnly Property Index() As Integer
            Get
                Return lIndex
            End Get
        End Property

        Public ReadOnly Property IsBlank() As Boolean Implements Table.ITableItem.IsBlank
            Get
                ' A column counts as blank when its header text is empty.
                Return lText = ""
            End Get
        End Property

        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return lIsDisposed
            End Get
        End Property

        Public ReadOnly Property IsEvaluated() As Boolean
            Get
                Return lIsEvaluated
            End Get
        End Property

        Public Property IsHidden() As Boolean
            Get
                Return lIsHidden
            End Get
            Set(ByVal value As Boolean)
                ' The open check comes first, so even a set that changes nothing throws on a
                ' closed table.
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                ' Showing column 0 is allowed; only hiding it throws.
                If lIndex = 0 Then If value Then Throw New Exception("First column not allowed to be hidden.")
                If value = lIsHidden Then Exit Property
                lIsHidden = value
                lTable.InvalidateLayout()
            End Set
        End Property

        ''' <summary>
        ''' Toggling between text and plain columns re-parses the header; any other descriptor reads
        ''' as False and setting False turns it into a plain column.
        ''' </summary>
        Public Property IsTextColumn() As Boolean
            Get
                Return lDescriptor = DescriptorEnum.Text
            End Get
            Set(value As Boolean)
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                If value = IsTextColumn Then Exit Property
                Dim newD As DescriptorEnum
                If value Then
                    newD = DescriptorEnum.Text
                Else
                    newD = DescriptorEnum.None
                End If
                ' The descriptor is changed before Parse because Parse picks its text or
                ' expression branch from the current descriptor.
                SetDescriptor(newD)
                textRenderer.Text = ""
                Parse(Me)
            End Set
        End Property

        ''' <summary>
        ''' True only for text columns with a user width above zero.
        ''' </summary>
        Public ReadOnly Property IsWidthUI() As Boolean
            Get
                If lWidthUI <= 0 Then Return False
                If lDescriptor <> DescriptorEnum.Text Then Return False
                Return True
            End Get
        End Property

        Public ReadOnly Property ItemType() As Table.ItemTypeEnum Implements Table.ITableItem.ItemType
            Get
                Return Table.ItemTypeEnum.ColumnHeader
            End Get
        End Property

        ''' <summary>
        ''' Changing the override can switch the column between cell-defined and globally defined;
        ''' see NotifyGlobalSymbolAssignmentTypeChanged.
        ''' </summary>
        Public Property OverrideGlobalSymbol() As Boolean
            Get
                Return lOverrideGlobalSymbol
            End Get
            Set(ByVal value As Boolean)
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                If lOverrideGlobalSymbol = value Then Exit Property
                lOverrideGlobalSymbol = value
                'The following is executed only if there is a symbolDefinition and the symbol is in the global set.
                If lSymbolDef IsNot Nothing AndAlso lTable.symbolsGlobal.ContainsKey(lSymbolDef.Symbol) Then
                    NotifyGlobalSymbolAssignmentTypeChanged(lTable.symbolsGlobal(lSymbolDef.Symbol))
                End If
            End Set
        End Property

        Public ReadOnly Property RegistryName() As String
            Get
                Return lRegistryName
            End Get
        End Property

        Public Property RenderTextMode() As RenderTextModeEnum
            Get
                Return lRenderTextMode
            End Get
            Set(ByVal value As RenderTextModeEnum)
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                If lRenderTextMode = value Then Exit Property
                lRenderTextMode = value
                ' Auto and Default both map to the renderer's Default mode.
                Select Case value
                    Case RenderTextModeEnum.AsMathExpression
                        textRenderer.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.AsMathExpression
                    Case RenderTextModeEnum.Auto, RenderTextModeEnum.Default
                        textRenderer.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
                    Case RenderTextModeEnum.IgnoreSpecialChars
                        textRenderer.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
                End Select
                ' Only evaluated cells are re-rendered; the rest are assumed to render when they
                ' are evaluated.
                For Each cl In lCells
                    If cl.IsEvaluated Then Cell.UpdateTextRendering(cl)
                Next
            End Set
        End Property

        Public ReadOnly Property RQVExpression() As tblMathExpression
            Get
                Return lRQVExpression
            End Get
        End Property

        Public Property ShowFormulas() As Boolean
            Get
                Return lShowFormulas
            End Get
            Set(ByVal value As Boolean)
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                lShowFormulas = value
            End Set
        End Property

        Public ReadOnly Property SymbolDef() As tblSymbolDefinition
            Get
                Return lSymbolDef
            End Get
        End Property

        Public ReadOnly Property Table() As Table Implements ITableItem.Table
            Get
                Return lTable
            End Get
        End Property

        ''' <summary>
        ''' Setting the text re-parses the header, which can change the descriptor, the symbol link
        ''' and the registry entry.
        ''' </summary>
        Public Property Text() As String Implements ITableItem.Text
            Get
                Return lText
            End Get
            Set(ByVal value As String)
                ' A static table skips the open check, undo tracking and Parse: the text is taken
                ' as a symbol, the column becomes cell-defined and is registered under that text.
                If lTable.IsStatic Then
                    lText = value
                    lSymbolDef = New tblSymbolDefinition(value, lTable)
                    lDescriptor = DescriptorEnum.SymbolCellDefined
                    lRegistryName = lText
                    lTable.ModifyColumnRegistry(Me, lRegistryName, True)
                    Exit Property
                End If
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                If lText = value Then Exit Property
                ' The undo record keeps the old text and this column's index (row -1) so the
                ' header text can be restored.
                If lTable.lTrackUndo Then
                    lTable.lUndoArgs.AddRecord(New UndoChangeRecordText(UndoChangeType.ColumnText,
                                                                             lTable, lText, -1, lIndex))
                End If
                lText = value
                Parse(Me)
            End Set
        End Property

        Public ReadOnly Property ValidationLog() As String
            Get
                Return lValidationLog
            End Get
        End Property

        Public ReadOnly Property Width() As Single
            Get
                Return lWidth
            End Get
        End Property

        ''' <summary>
        ''' Restricts the value to a minimum of zero, matching the check in the setter.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, False, False, False)>
        Public Property WidthUI() As Single
            Get
                Return lWidthUI
            End Get
            Set(ByVal value As Single)
                If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
                If value < 0 Then Throw New Exception("Width must be greater than or equal to zero")
                If value = lWidthUI Then Exit Property
                lWidthUI = value
                lTable.InvalidateLayout()
            End Set
        End Property

        ''' <summary>
        ''' Undoes what Parse registered: the registry entry, the constant assigning expression,
        ''' membership in assigningColumns, the assignment-type watcher and the hosted-assignment
        ''' override, then resets header, "-&gt;" expression, descriptor and log.
        ''' </summary>
        Private Shared Sub ClearParsedData(ByVal col As Column)
            col.lTable.InvalidateLayout()
            If col.lRegistryName <> "" Then
                col.lTable.ModifyColumnRegistry(col, col.lRegistryName, False)
            End If
            If col.lSymbolDef IsNot Nothing Then
                If col.lDescriptor = DescriptorEnum.SymbolCellDefined OrElse
                        col.lDescriptor = DescriptorEnum.Text Then
                    ' Only cell-defined and text columns had constEx added as an assigning
                    ' expression in SetDescriptor.
                    SymbolDefinition.RemoveAssigningExpression(col.lSymbolDef, col.constEx)
                End If
                col.lSymbolDef.assigningColumns.Remove(col)
                col.lTable.RemoveSymbolAssignmentTypeWatcher(col.lSymbolDef.Symbol, col)
                col.lTable.RemoveSymbolsHostedAssignmentOverride(col.SymbolDef, col)
            End If
            col.lHeaderExpression.InputString = ""
            If col.lRQVExpression IsNot Nothing Then
                col.lRQVExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                col.lRQVExpression = Nothing
            End If
            ' The descriptor is reset while lSymbolDef is still set, so SetDescriptor's fallback
            ' branch also removes the symbol registrations; afterwards the descriptor is None and
            ' any later SetDescriptor with a real value counts as a change.
            col.SetDescriptor(DescriptorEnum.None)
            col.lSymbolDef = Nothing
            col.lValidationLog = ""
            col.lRegistryName = ""
            col.textRenderer.Text = ""
        End Sub

        Friend ReadOnly Property HeaderDisplayOption() As HeaderDisplayOptionEnum
            Get
                Return lHeaderDisplayOption
            End Get
        End Property

        ''' <summary>
        ''' Decides how the header is drawn: hidden, as the header expression, as the symbol alone,
        ''' or as text through textRenderer.
        ''' </summary>
        Friend Shared Sub DiscernDisplayOption(ByVal col As Column)
            If col.lIsHidden Then
                col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Hidden
                Exit Sub
            End If
            Select Case col.lDescriptor
                Case DescriptorEnum.Expression,
                                     DescriptorEnum.SymbolExpressionDefined,
                                     DescriptorEnum.SymbolGlobalDefined,
                                     DescriptorEnum.SymbolCellDefined
                    ' With formulas shown, every expression or symbol column draws its full header
                    ' expression.
                    If col.lShowFormulas Then
                        col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Expression
                    Else
                        ' The symbol alone is drawn only for symbol columns whose header
                        ' expression has an assigned symbol atom.
                        Dim symBool As Boolean = col.lDescriptor <> DescriptorEnum.Expression AndAlso
                                        (col.SymbolDef IsNot Nothing AndAlso col.lHeaderExpression.AtomSymbolAssigned IsNot Nothing)
                        ' A comment prefix is drawn followed directly by the symbol, e.g. prefix
                        ' "Speed " and symbol v render "Speed v" as a math expression using the
                        ' column's text mode.
                        If col.lHeaderExpression.CommentPrefix <> "" Then
                            col.textRenderer.Text = col.HeaderExpression.CommentPrefix
                            If col.SymbolDef IsNot Nothing Then
                                col.textRenderer.Text &= col.SymbolDef.Symbol
                                col.textRenderer.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.AsMathExpression
                                Select Case col.lRenderTextMode
                                    Case RenderTextModeEnum.AsMathExpression
                                        col.textRenderer.MathExpression.RenderTextMode = RenderTextModeEnum.AsMathExpression
                                    Case RenderTextModeEnum.Auto, RenderTextModeEnum.Default
                                        col.textRenderer.MathExpression.RenderTextMode = RenderTextModeEnum.Default
                                    Case RenderTextModeEnum.IgnoreSpecialChars
                                        col.textRenderer.MathExpression.RenderTextMode = RenderTextModeEnum.IgnoreSpecialChars
                                End Select
                            End If
                            col.lHeaderDisplayOption = HeaderDisplayOptionEnum.TextRenderer
                        ElseIf col.lHeaderExpression.CommentSuffix <> "" Then
                            col.textRenderer.Text = col.HeaderExpression.CommentSuffix
                            col.lHeaderDisplayOption = HeaderDisplayOptionEnum.TextRenderer
                        Else
                            If symBool Then
                                col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Symbol
                            Else
                                col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Expression
                            End If
                        End If
                    End If
                ' Text columns show their symbol when one was recognised, otherwise their
                ' truncated header text.
                Case DescriptorEnum.Text
                    If col.SymbolDef IsNot Nothing AndAlso col.lHeaderExpression.AtomSymbolAssigned IsNot Nothing Then
                        col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Symbol
                    Else
                        col.textRenderer.Text = col.lText
                        col.lHeaderDisplayOption = HeaderDisplayOptionEnum.TextRenderer
                    End If
                Case DescriptorEnum.None
                    col.lHeaderDisplayOption = HeaderDisplayOptionEnum.Expression
            End Select
        End Sub

        ''' <summary>
        ''' Detaches the column from the table: parsed data is cleared without notifying cells, then
        ''' the header and contour expressions leave the expression system and the table's contour
        ''' values for this column are removed.
        ''' </summary>
        Friend Sub Dispose()
            ' Set before ClearParsedData so SetDescriptor skips cell updates on a column being
            ' removed.
            isDisposing = True
            ClearParsedData(Me)
            lHeaderExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
            isDisposing = False
            lIsDisposed = True
            For Each hx In contourExpressions
                If hx IsNot Nothing Then
                    MathExpression.SetExpressionSystem(hx, Nothing, ExpressionSystemMemberTypeEnum.None)
                End If
            Next
            contourExpressions.Clear()
            If lTable.lContourGradient.ContainsKey(Me) Then
                lTable.lContourGradient.RemoveContourValues(Me)
            End If
        End Sub

        ''' <summary>
        ''' Returns True with the symbol in retSym when the expression is an assignment (e.g. "a =
        ''' 3" gives "a") or a single symbol, units or function atom (e.g. "a"); "a + b" or an empty
        ''' expression return False and leave retSym unchanged.
        ''' </summary>
        Public Shared Function ExpressionHasSymbolDef(ByVal hx As MathExpression, ByRef retSym As String) As Boolean
            If hx.atoms.Count = 0 Then Return False
            If (hx.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) > 0 Then
                retSym = hx.AssignedSymbol
                Return True
            End If
            Dim firstAtom = hx.atoms(0)
            If hx.atoms.Count = 1 Then
                If firstAtom.AtomType = AtomTypeEnum.Symbol OrElse
                        firstAtom.AtomType = AtomTypeEnum.Units OrElse
                        firstAtom.AtomType = AtomTypeEnum.Function Then
                    retSym = firstAtom.Symbol
                    Return True
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' The header expression is joined to the table's expression system as a persistent member
        ''' so it can see the table's symbols.
        ''' </summary>
        Friend Sub New(ByVal table As Table, ByVal index As Integer)
            lTable = table
            lIndex = index
            textRenderer = New MainClassLibrary.TextRenderer
            textRenderer.Alignment = Alignment.TopLeft
            textRenderer.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
            lHeaderExpression = New hdrMathExpression(Me)
            SetFont(Me)
            MathExpression.SetExpressionSystem(lHeaderExpression, table, ExpressionSystemMemberTypeEnum.Persistent)
            SyncContourExpressionCount(Me)
        End Sub

        ''' <summary>
        ''' Called when a watched global symbol's assignment type changes; it moves the column
        ''' between globally and cell-defined, opening the table first when needed because the
        ''' switch changes the cells.
        ''' </summary>
        Friend Sub NotifyGlobalSymbolAssignmentTypeChanged(ByVal sdGlobal As SymbolDefinition)
            Select Case lDescriptor
                Case DescriptorEnum.SymbolGlobalDefined
                    ' A globally defined column falls back to defining the symbol from its cells
                    ' when overridden or when the global assignment is absent or not evaluable.
                    If lOverrideGlobalSymbol OrElse
                            sdGlobal.AssignmentType = SymbolAssignmentTypeEnum.None OrElse
                            sdGlobal.AssignmentType = SymbolAssignmentTypeEnum.NotEvaluable Then
                        If Not lTable.IsOpen Then lTable.Open()
                        SetDescriptor(DescriptorEnum.SymbolCellDefined)
                    End If
                Case DescriptorEnum.SymbolCellDefined
                    ' The reverse switch happens only without an override and with a usable global
                    ' assignment.
                    If Not lOverrideGlobalSymbol AndAlso
                            sdGlobal.AssignmentType <> SymbolAssignmentTypeEnum.None AndAlso
                            sdGlobal.AssignmentType <> SymbolAssignmentTypeEnum.NotEvaluable Then
                        If Not lTable.IsOpen Then lTable.Open()
                        SetDescriptor(DescriptorEnum.SymbolGlobalDefined)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Re-derives everything from lText; the descriptor starts as None, so any path that jumps
        ''' to jmp1 from the expression branch leaves the column plain with the reason in the log.
        ''' </summary>
        Friend Shared Sub Parse(ByVal col As Column)
            Dim newD As DescriptorEnum = DescriptorEnum.None
            ' Text columns keep Text as their descriptor whatever the header holds.
            If col.lDescriptor = DescriptorEnum.Text Then
                newD = DescriptorEnum.Text
                ' ClearParsedData sets the descriptor to None, so the final SetDescriptor(Text)
                ' counts as a change and registers the symbol again.
                ClearParsedData(col)
                'truncate the contour component of the string if present.
                Dim ptr As Integer = col.lText.IndexOf("->")
                If ptr >= 0 Then
                    col.lText = (col.lText.Substring(0, ptr))
                End If
                'then, do the same with "=" or "(".
                ptr = col.lText.IndexOf("=")
                If ptr >= 0 Then
                    col.lText = (col.lText.Substring(0, ptr)).Trim
                End If
                ptr = col.lText.IndexOf("(")
                If ptr >= 0 Then
                    col.lText = (col.lText.Substring(0, ptr)).Trim
                End If
                col.textRenderer.Text = col.lText
                Dim hx = col.lHeaderExpression
                hx.InputString = col.lText
                If Not col.IsBlank Then
                    If hx.IsValid Then
                        ' Only a header that is exactly one symbol, units or function atom links
                        ' the text column to a symbol.
                        If hx.ExpressionDescriptor = MathExpressionDescriptorEnum.None AndAlso hx.atoms.Count = 1 Then
                            If hx.atoms(0).AtomType = AtomTypeEnum.Symbol OrElse
                                    hx.atoms(0).AtomType = AtomTypeEnum.Units OrElse
                                    hx.atoms(0).AtomType = AtomTypeEnum.Function Then
                                col.lSymbolDef = col.lTable.GetSymbolDefinition(hx.atoms(0).Symbol)
                            End If
                        End If
                    Else
                        ' Invalid text without comment markers leaves the column unregistered;
                        ' invalid text with a comment still registers under its text.
                        If (hx.ExpressionDescriptor And MathExpressionDescriptorEnum.SuffixComment) = 0 AndAlso
                                    (hx.ExpressionDescriptor And MathExpressionDescriptorEnum.PrefixComment) = 0 Then
                            col.lValidationLog = hx.ValidationLog
                            GoTo jmp1
                        End If
                    End If
                End If
            Else
                ClearParsedData(col)
                'A symbol definition applied to the header without attending cell assignents should exclude the asssignment operator.
                'As such, identify expressions ending with "->" and truncate. This operator would have been appropriate only if
                'cell assignments were to accompany.
                If col.lText.EndsWith("->") Then
                    col.lText = col.lText.Substring(0, col.lText.Length - 2)
                End If

                Dim hx = col.lHeaderExpression
                Dim mtch As System.Text.RegularExpressions.Match

                ' The comment-aware pattern is tried first; if it fails the plain "->" pattern is
                ' tried.
                Dim rqvPt As New System.Text.RegularExpressions.Regex(rqvPtrnWithComment)
                mtch = rqvPt.Match(col.lText)
                If mtch.Success Then
                    Dim s = mtch.Result("${r}")
                    ' If the "->" part contains a double quote, no separate expression is made and
                    ' the whole text goes to the header expression.
                    If s.Contains("""") Then
                        hx.InputString = col.lText
                    Else
                        col.lRQVExpression = New tblMathExpression(col)
                        col.lRQVExpression.SetFont(col.lTable.lFontFamily, col.lTable.lFontSize)
                        MathExpression.SetExpressionSystem(col.lRQVExpression, col.lTable, ExpressionSystemMemberTypeEnum.Persistent)
                        col.lRQVExpression.InputString = s
                        Dim suffix = mtch.Result("${c}")
                        If suffix = "" Then
                            ' The header keeps only the text before "->", with the comment
                            ' re-attached, e.g. "x->a+1//note" gives header "x//note" and "->"
                            ' expression "a+1".
                            hx.InputString = col.lText.Substring(0, mtch.Index)
                        Else
                            hx.InputString = col.lText.Substring(0, mtch.Index) & "//" & mtch.Result("${c}")
                        End If
                    End If
                Else
                    rqvPt = New System.Text.RegularExpressions.Regex(rqvPtrn)
                    mtch = rqvPt.Match(col.lText)
                    If mtch.Success Then
                        Dim s = mtch.Result("${r}")
                        If s.Contains("""") Then
                            hx.InputString = col.lText
                        Else
                            col.lRQVExpression = New tblMathExpression(col)
                            col.lRQVExpression.SetFont(col.lTable.lFontFamily, col.lTable.lFontSize)
                            MathExpression.SetExpressionSystem(col.lRQVExpression, col.lTable, ExpressionSystemMemberTypeEnum.Persistent)
                            col.lRQVExpression.InputString = s
                            hx.InputString = col.lText.Substring(0, mtch.Index)
                        End If
                    Else
                        hx.InputString = col.lText
                    End If
                End If
                'note- in above instruction, do not use ".TrimStart" to clean up the end of the string because that will remove the comment
                'suffix if it begins immediately after an unbounded expression.

                If col.IsBlank Then
                    col.lValidationLog = "Expression is essentially blank."
                    GoTo jmp1
                Else
                    If Not hx.IsValid Then
                        col.lValidationLog = "Expression is invalid: " & hx.ValidationLog
                        GoTo jmp1
                    Else
                        ' Function definitions are rejected, leaving the descriptor None.
                        If (hx.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) Then
                            col.lValidationLog = "Defining a function is not appropriate for a column header."
                            GoTo jmp1
                        End If
                        ' An assignment header defines the symbol itself, e.g. "v = d/t" links v.
                        If (hx.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) Then
                            col.lSymbolDef = hx.AtomSymbolAssigned.SymbolDef
                            newD = DescriptorEnum.SymbolExpressionDefined
                        Else
                            If hx.atoms.Count = 0 Then
                                col.lValidationLog = "Expression is essentially blank."
                                GoTo jmp1
                            End If
                            Dim sym As String = Nothing
                            ' A bare symbol is globally defined only when the override is off, the
                            ' table hosts an assigning expression for it and its assignment type
                            ' is not None; otherwise the cells define it.
                            If ExpressionHasSymbolDef(hx, sym) Then
                                col.lSymbolDef = col.lTable.GetSymbolDefinition(sym)
                                With col.lSymbolDef
                                    If Not col.lOverrideGlobalSymbol AndAlso
                                            col.lTable.symbolsHostedAssigningExpressions.ContainsKey(col.lSymbolDef) AndAlso
                                            .AssignmentType <> SymbolAssignmentTypeEnum.None Then
                                        newD = DescriptorEnum.SymbolGlobalDefined
                                    Else
                                        newD = DescriptorEnum.SymbolCellDefined
                                    End If
                                End With
                            Else
                                ' Any other valid expression is a plain expression header.
                                newD = DescriptorEnum.Expression
                            End If
                        End If
                    End If
                End If
            End If
            ' Registration runs only on successful paths; a symbol column is registered and
            ' watched under its symbol name, any other column under its text.
            If col.lText <> "" Then
                If col.lSymbolDef Is Nothing Then
                    col.lRegistryName = col.lText
                Else
                    col.lTable.AddSymbolAssignmentTypeWatcher(col.lSymbolDef.Symbol, col)
                    col.lRegistryName = col.lSymbolDef.Symbol
                End If
                col.lTable.ModifyColumnRegistry(col, col.lRegistryName, True)
            End If
            col.lValidationLog = "OK"
jmp1:
            ' Reached on every path, so the descriptor always ends up as the parsed one (None
            ' after an error in the expression branch).
            col.SetDescriptor(newD)
        End Sub

        ''' <summary>
        ''' Applies a descriptor change and keeps symbol registrations consistent; calling it with
        ''' the current descriptor does nothing, including no re-registration.
        ''' </summary>
        Friend Sub SetDescriptor(d As DescriptorEnum)
            If lDescriptor <> d Then
                lDescriptor = d
                If Not isDisposing AndAlso Not lIsDisposed Then
                    For Each cl In lCells
                        Cell.UpdateForColumnType(cl)
                    Next
                    lTable.NotifyEvaluationOutdated(Me)
                End If
                With lSymbolDef
                    ' Requires lSymbolDef to be set before the call; Parse does this so the new
                    ' descriptor registers the right symbol.
                    If lSymbolDef IsNot Nothing Then
                        Select Case d
                            Case DescriptorEnum.SymbolExpressionDefined,
                                                                 DescriptorEnum.SymbolCellDefined,
                                                                 DescriptorEnum.Text
                                ' Columns that define the symbol themselves override the table's
                                ' hosted assignment and join the symbol's assigning columns;
                                ' cell-defined and text columns also supply constEx as an
                                ' assigning expression.
                                lTable.AddSymbolsHostedAssignmentOverride(lSymbolDef, Me)
                                .assigningColumns.Add(Me)
                                If d = DescriptorEnum.SymbolCellDefined OrElse d = DescriptorEnum.Text Then
                                    SymbolDefinition.AddAssigningExpression(lSymbolDef, constEx)
                                End If
                            ' Globally defined columns stay among the assigning columns but give
                            ' up the constant and the override, so the global assignment is used.
                            Case DescriptorEnum.SymbolGlobalDefined
                                SymbolDefinition.RemoveAssigningExpression(lSymbolDef, constEx)
                                lTable.RemoveSymbolsHostedAssignmentOverride(lSymbolDef, Me)
                                .assigningColumns.Add(Me)
                            ' Expression and plain columns drop the constant and the override.
                            Case Else
                                SymbolDefinition.RemoveAssigningExpression(lSymbolDef, constEx)
                                lTable.RemoveSymbolsHostedAssignmentOverride(lSymbolDef, Me)
                        End Select
                    End If
                End With
            End If
        End Sub

    End Class

End Class
End Namespace
