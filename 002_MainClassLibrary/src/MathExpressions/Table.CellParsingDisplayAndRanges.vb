' Turns a table cell's typed text into a value according to how the cell is classed (expression,
' number, text, or a value taken from its column), and keeps that class in step with the column's
' own descriptor. It also builds the value shown in a cell, and handles rectangular cell ranges
' and the table's set of selected ranges. UpdateForColumnType picks the cell's class from the
' column and then calls Parse, which checks the text, sets the value and validity, and invalidates
' evaluation. A CellDisplayValue has to be updated and measured before it is drawn. CellRange
' turns an anchor cell and a corner cell into normalized indices, a kind of shape and pixel
' bounds. CellRangeSelection keeps a list of these ranges and updates the owning table's selection
' mode, active item and selection nub.
Imports System.Drawing.Drawing2D
Namespace MathExpressions
Partial Public Class Table
    Implements IAssigningExpression, IDependentOnSymbol, IExpression, IExpressionSystem, ITableItem

    ''' <summary>
    ''' Represents the entity at the intersection of a row and column of the table.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class Cell
        Implements IComparable(Of Cell), IDisposable, ITableItem

        ''' <summary>
        ''' Parse and UpdateForColumnType branch on this value, and Parse can change it: an
        ''' Expression cell whose text is a plain double is turned into Number.
        ''' </summary>
        Public Enum DescriptorEnum
            None
            Expression
            Number
            Overridden 'Value set from appropriate column value
            Text
        End Enum
#Region "Input Parsing functions"
        ''' <summary>
        ''' Reads lText according to lDescriptor and sets lValue, lIsExpressionValid and
        ''' lValidationLog. Overridden and None cells are left as they are. When
        ''' suppressOverrideGlobal is True, a nonblank cell does not set the column's
        ''' OverrideGlobalSymbol flag; UpdateForColumnType uses this when it rebuilds text from a
        ''' value the column had supplied.
        ''' </summary>
        Private Sub Parse(ByVal isReparse As Boolean, Optional ByVal suppressOverrideGlobal As Boolean = False)
            Select Case lDescriptor
                Case DescriptorEnum.Expression
                    If Not suppressOverrideGlobal AndAlso Not IsBlank Then lColumn.OverrideGlobalSymbol = True
                    Dim x As Double
                    ' A literal such as "2.5" is not kept as an expression: it is stored as the
                    ' number 2.5 with no units, and the cell switches to Number before
                    ' ModifyExpression is called.
                    If Double.TryParse(lText, x) Then
                        GeneralValue.SetNumberAndUnits(lValue, x, Nothing)
                        Me.lDescriptor = DescriptorEnum.Number
                        ModifyExpression(Me, False)
                        lIsExpressionValid = False
                        InvalidateEvaluation(Me)
                    Else
                        ' Evaluation is invalidated and the old symbol dependencies are removed
                        ' before the new text is parsed, whether or not the new text turns out to
                        ' be valid.
                        InvalidateEvaluation(Me)
                        lExpression.RemoveSymbolDependencies()
                        With lExpression
                            If Not isReparse Then .InputString = lText 'If this is a re-parse, we assume that the text was modified externally, such as by a column.
                            ' A blank expression skips every check below and goes straight to the
                            ' valid state.
                            If Not IsBlank Then
                                If isReparse Then .Parse() 'Otherwise, the expression was already parsed by the InputString property.
                                ' Validity is cleared first, so each Exit Select below leaves the
                                ' cell invalid with its own log message. Only text that passes
                                ' every check reaches the True assignment.
                                lIsExpressionValid = False
                                If Not (.IsValid) Then
                                    lValidationLog = "The cell expression is invalid: " & .ValidationLog
                                    Exit Select
                                End If
                                ' ExpressionDescriptor is a set of bit flags. Assignments,
                                ' function definitions and requests for value are each rejected,
                                ' and when several flags are set, the order of these checks
                                ' decides which message is logged.
                                If (.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then
                                    lValidationLog = "Assigning a symbol is not appropriate for a cell."
                                    Exit Select
                                End If
                                If (.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) <> 0 Then
                                    lValidationLog = "Defining a function is not appropriate for a cell."
                                    Exit Select
                                End If
                                If (.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue) <> 0 Then
                                    lValidationLog = "A request for value not appropriate for a cell."
                                    Exit Select
                                End If
                            End If
                            ' Blank expressions also land here, so an empty expression cell counts
                            ' as valid.
                            lIsExpressionValid = True
                            lValidationLog = "Expression valid; not evaluated."
                        End With
                    End If
                Case DescriptorEnum.Text
                    ' A text cell stores the raw text as its value, then works out again whether
                    ' that text is drawn as math.
                    If Not suppressOverrideGlobal AndAlso Not IsBlank Then lColumn.OverrideGlobalSymbol = True
                    lValue.Text = lText
                    UpdateTextRendering(Me)
                    lIsExpressionValid = False
                    InvalidateEvaluation(Me)
                Case DescriptorEnum.Number
                    Dim x As Double
                    ' Two forms are accepted: a plain double, or a double with a trailing percent
                    ' sign that is scaled by 0.01. For example, "12.5%" is stored as 0.125 with no
                    ' units.
                    If Double.TryParse(lText, x) Then
                        GeneralValue.SetNumberAndUnits(lValue, x, Nothing)
                        Me.lDescriptor = DescriptorEnum.Number
                        lIsExpressionValid = False
                        ' Here the column override is set only after the text has parsed, unlike
                        ' the expression and text branches, which set it first.
                        If Not suppressOverrideGlobal AndAlso Not IsBlank Then lColumn.OverrideGlobalSymbol = True
                        InvalidateEvaluation(Me)
                    ElseIf lText.EndsWith("%") AndAlso Double.TryParse(lText.TrimEnd("%"c), x) Then
                        GeneralValue.SetNumberAndUnits(lValue, x * 0.01, Nothing)
                        Me.lDescriptor = DescriptorEnum.Number
                        lIsExpressionValid = False
                        If Not suppressOverrideGlobal AndAlso Not IsBlank Then lColumn.OverrideGlobalSymbol = True
                        InvalidateEvaluation(Me)
                    ElseIf lTable.isImportingData Then
                        Column.SetDescriptor(Column.DescriptorEnum.Text)
                    Else
                        ' Otherwise the cell gives up its Number class and UpdateForColumnType
                        ' works it out again from the column. In a None column, nonblank text such
                        ' as "2*x" becomes an Expression cell and is parsed as one.
                        lDescriptor = DescriptorEnum.None
                        UpdateForColumnType(Me)
                        ' Only the empty-text route in UpdateForColumnType leads back to Number
                        ' here, and it marks the cell as evaluated, so evaluation has to be
                        ' invalidated again.
                        If lDescriptor = DescriptorEnum.Number Then InvalidateEvaluation(Me)
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Used when the text was changed from outside the cell: the expression is parsed again
        ''' from its current input, not replaced with lText.
        ''' </summary>
        Friend Sub Reparse()
            Parse(True)
        End Sub
#End Region
#Region "Friend functions"
        ''' <summary>
        ''' Gives the table, the row and column indices and, for most classes, the cell text.
        ''' Overridden cells show the column's text instead, and None cells show only their
        ''' position.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim returnString As String = lTable.ToString & ", Cell(" & RowIndex.ToString & "," & ColumnIndex.ToString & ")"
            Select Case lDescriptor
                Case DescriptorEnum.Expression, DescriptorEnum.Text, DescriptorEnum.Number
                    returnString &= " " & lText
                Case DescriptorEnum.Overridden
                    returnString &= " colText: " & lColumn.Text
            End Select
            Return returnString
        End Function
        ''' <summary>
        ''' Only numeric values can have a contour color. Whether one applies is decided by
        ''' Column.GetContourColor from the column and the value.
        ''' </summary>
        Friend Shared Sub UpdateContourColor(ByVal c As Cell)
            If c.lValue.ValueType = ValueTypeEnum.Number Then
                c.lHasContourColor = Column.GetContourColor(c.lColumn, c.lValue, c.lContourColor)
            Else
                c.lHasContourColor = False
            End If
        End Sub
        ''' <summary>
        ''' In Auto mode, nonblank text is drawn as math when it names a symbol of the table's
        ''' expression system or looks like an expression; otherwise special characters are ignored.
        ''' Blank or non-text values keep their current mode. Other column modes are cast directly,
        ''' so the two enums must keep matching numeric values.
        ''' </summary>
        Friend Shared Sub UpdateTextRendering(ByVal c As Cell)
            If c.lColumn.RenderTextMode = RenderTextModeEnum.Auto Then
                If c.lValue.ValueType = ValueTypeEnum.Text AndAlso Not c.IsBlank Then
                    If c.lTable.lExpressionSystem IsNot Nothing AndAlso c.lTable.lExpressionSystem.HasSymbol(c.lValue.Text) Then
                        c.lValue.RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    ElseIf AtomText.LooksLikeExpression(c.lValue.Text) Then
                        c.lValue.RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    Else
                        c.lValue.RenderTextMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars
                    End If
                End If
            Else
                c.lValue.RenderTextMode = CType(c.lColumn.RenderTextMode, TextRenderer.RenderModeEnum)
            End If
        End Sub
        ''' <summary>
        ''' Works in two stages. First it maps the column's descriptor to the class it implies for
        ''' the cell: Expression, SymbolExpressionDefined and SymbolGlobalDefined give Overridden,
        ''' Text gives Text, and None or SymbolCellDefined give Expression unless the text is empty.
        ''' Then it moves the cell from its old class to that one. A column descriptor not listed
        ''' here leaves columnDescriptor at None, which reaches the exception below.
        ''' </summary>
        Friend Shared Sub UpdateForColumnType(ByVal c As Cell)
            Dim oldDescriptor As DescriptorEnum = c.lDescriptor, columnDescriptor As DescriptorEnum
            With c.Column
                Select Case .Descriptor
                    Case Column.DescriptorEnum.Expression
                        columnDescriptor = DescriptorEnum.Overridden
                    Case Column.DescriptorEnum.None, Column.DescriptorEnum.SymbolCellDefined
                        ' An empty cell in a free column: if it was overridden and already
                        ' evaluated, a number without units stays as a Number and gets text from
                        ' its value, while a number with units becomes an Expression so the units
                        ' survive. Any other empty cell becomes an evaluated zero.
                        If c.lText = "" Then
                            If oldDescriptor = DescriptorEnum.Overridden AndAlso c.lIsEvaluated Then
                                If c.lValue.ValueType = ValueTypeEnum.Number AndAlso c.lValue.Units Is Nothing Then
                                    c.lDescriptor = DescriptorEnum.Number
                                    c.lText = c.lValue.ToString
                                    c.lIsExpressionValid = False
                                    ' Both early exits leave the cell as a Number, so skipping the
                                    ' AllCellsNumbers update at the end does not change those
                                    ' flags.
                                    Exit Sub
                                Else : columnDescriptor = DescriptorEnum.Expression 'value has numeric and units so treated as an expression
                                End If
                            Else
                                c.lDescriptor = DescriptorEnum.Number
                                GeneralValue.SetNumberAndUnits(c.lValue, 0, Nothing)
                                c.lIsExpressionValid = False
                                c.lIsEvaluated = True
                                Exit Sub
                            End If
                        Else
                            columnDescriptor = DescriptorEnum.Expression
                        End If
                    Case Column.DescriptorEnum.SymbolExpressionDefined
                        columnDescriptor = DescriptorEnum.Overridden
                    Case Column.DescriptorEnum.SymbolGlobalDefined
                        columnDescriptor = DescriptorEnum.Overridden
                    Case Column.DescriptorEnum.Text
                        columnDescriptor = DescriptorEnum.Text
                End Select
            End With
            Select Case columnDescriptor
                Case DescriptorEnum.Expression
                    ' Moving to Expression: existing Expression and Number cells keep their class
                    ' and are only invalidated, so a numeric cell in a free column stays numeric.
                    Select Case oldDescriptor
                    Case DescriptorEnum.Expression 'Nothing changes; just invalidate
                        InvalidateEvaluation(c)
                    Case DescriptorEnum.None
                        c.lDescriptor = columnDescriptor
                        ModifyExpression(c, True)
                        c.lIsEvaluated = True
                        c.Parse(False)
                    Case DescriptorEnum.Number
                        InvalidateEvaluation(c)
                    Case DescriptorEnum.Overridden
                        c.lDescriptor = columnDescriptor
                        ModifyExpression(c, True)
                        With c.lValue
                            ' A value the column had supplied becomes the cell's own text, or an
                            ' empty string if there is no value. It is parsed with the override
                            ' suppressed so that this conversion alone does not mark the column as
                            ' overriding the global symbol.
                            If c.lValue.ValueType <> ValueTypeEnum.None Then c.lText = c.lValue.ToString Else c.lText = ""
                            c.Parse(False, True)
                        End With
                    Case DescriptorEnum.Text
                        c.lDescriptor = columnDescriptor
                        ModifyExpression(c, True)
                        c.Parse(False)
                    End Select
                ' An overridden cell drops its own text; only an old Expression cell needs its
                ' expression changed with ModifyExpression.
                Case DescriptorEnum.Overridden
                    c.lDescriptor = columnDescriptor
                    If oldDescriptor = DescriptorEnum.Expression Then ModifyExpression(c, False)
                    c.lText = ""
                    InvalidateEvaluation(c)
                Case DescriptorEnum.Text
                    c.lDescriptor = columnDescriptor
                    If oldDescriptor = DescriptorEnum.Expression Then ModifyExpression(c, False)
                    c.Parse(False)
                Case Else
                    Throw New Exception("Cell.Descriptor set to unexpected value: " & columnDescriptor.ToString)
            End Select
            ' This only ever clears the AllCellsNumbers flags of the column and the row; setting
            ' them back to True is left to other code.
            If c.lDescriptor <> DescriptorEnum.Number Then
                c.Column.AllCellsNumbers = False
                c.Row.AllCellsNumbers = False
            End If
        End Sub
#End Region
#Region "IDisposable Implementation"
        ReadOnly Property IsDisposed As Boolean
            Get
                Return lIsDisposed
            End Get
        End Property
        ''' <summary>
        ''' A second call returns at once. Every dependent expression is told that the cell is going
        ''' away, and an Expression cell detaches its expression from the expression system before
        ''' the cell lets go of its references.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If lIsDisposed Then Exit Sub
            If disposing Then
                ' get rid of managed resources
                Dim arr(dependencies.Count - 1) As tblMathExpression
                ' The loop runs over a copy, so NotifyCellDisposed can change the dependencies
                ' collection without breaking the enumeration.
                dependencies.CopyTo(arr)
                For Each dep As tblMathExpression In arr
                    dep.NotifyCellDisposed(Me)
                Next
                dependencies.Clear()
                If lDescriptor = DescriptorEnum.Expression Then
                    lExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    lExpression = Nothing
                End If
                lColumn = Nothing
                lRow = Nothing
                lValue = Nothing
            End If
            lIsDisposed = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
        ''' <summary>
        ''' What a cell draws: its own copy of the cell value, which may be multiplied by the
        ''' column's request-for-value expression. When that expression is shown, it follows the
        ''' value after a gap the width of an implied-multiplication operator. Call Update, then
        ''' Measure, then Draw.
        ''' </summary>
        Public Class CellDisplayValue

            Protected lAscent As Single
            Private arrowWidth As Single, atomTimesImplied As AtomOperator, ownerCell As Cell
            Private isUpdated As Boolean
            Friend showRQVExpression As Boolean
            Protected lSize As SizeF
            Private lValue As GeneralValueGraphical
            Private Shared rqvChar As Char = Convert.ToChar(174)

            Friend Property Ascent As Single
                Get
                    Return lAscent
                End Get
                Set(ByVal value As Single)
                    lAscent = value
                End Set
            End Property
            Friend ReadOnly Property Descent As Single
                Get
                    ' Worked out from the total height, so it is only meaningful after Measure has
                    ' set both height and ascent.
                    Return Height - lAscent
                End Get
            End Property
            Friend Property Height As Single
                Get
                    Return lSize.Height
                End Get
                Set(value As Single)
                    lSize.Height = value
                End Set
            End Property
            Public ReadOnly Property Value As GeneralValueGraphical
                Get
                    Return lValue
                End Get
            End Property
            Friend Property Width As Single
                Get
                    Return lSize.Width
                End Get
                Set(value As Single)
                    lSize.Width = value
                End Set
            End Property

            ''' <summary>
            ''' Copies the layout state and makes deep copies of the graphical parts for the target
            ''' cell's table, then points the copy at cell c instead of the original owner.
            ''' </summary>
            Friend Function Clone(ByVal c As Cell) As Object
                Dim returnValue As New CellDisplayValue
                returnValue.lAscent = Me.lAscent
                returnValue.arrowWidth = Me.arrowWidth
                returnValue.atomTimesImplied = CType(Me.atomTimesImplied.Clone(c.lTable), AtomOperator)
                returnValue.ownerCell = c
                returnValue.isUpdated = Me.isUpdated
                returnValue.showRQVExpression = Me.showRQVExpression
                returnValue.lSize = Me.lSize
                returnValue.lValue = Me.lValue.Clone(c.lTable)
                Return returnValue
            End Function
            ''' <summary>
            ''' Uses the widths set by the last Measure. The implied-multiplication operator only
            ''' takes up space between the value and the expression; it is not drawn.
            ''' </summary>
            Friend Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
                Dim pt As PointF = anchor
                pt.Y = anchor.Y
                lValue.Draw(g, pt, pen)
                pt.X += (lValue.Width + atomTimesImplied.Width)
                If showRQVExpression Then
                    Dim rqvExpr As tblMathExpression = ownerCell.Column.RQVExpression
                    rqvExpr.Draw(g, pt, pen.Color)
                    pt.X += rqvExpr.Width
                End If
            End Sub
            ''' <summary>
            ''' Makes the next Measure call Update again and measure the value afresh.
            ''' </summary>
            Friend Shared Sub Invalidate(ByVal cdv As CellDisplayValue)
                cdv.lValue.InvalidateSize()
                cdv.isUpdated = False
            End Sub
            ''' <summary>
            ''' Width adds up the value, the operator gap and the request expression. Height is the
            ''' largest ascent plus the largest descent, so all parts share one baseline. For
            ''' example, a value with ascent 10 and descent 4 next to an expression with ascent 12
            ''' and descent 3 gives ascent 12 and height 15.
            ''' </summary>
            Friend Sub Measure(ByVal g As Graphics)
                If Not isUpdated Then Update()
                lValue.Measure(g)
                Me.Width = lValue.Width
                Dim maxAscent As Single
                maxAscent = Math.Max(lValue.Ascent, maxAscent)
                Dim maxDescent As Single
                maxDescent = Math.Max(lValue.Descent, maxDescent)
                If showRQVExpression Then
                    With ownerCell.Column.RQVExpression
                        .Layout(g)
                        atomTimesImplied.Measure(g)
                        Me.Width += (atomTimesImplied.Width + .Width)
                        maxAscent = Math.Max(.Ascent, maxAscent)
                        maxDescent = Math.Max(.Descent, maxDescent)
                    End With
                End If
                lAscent = maxAscent
                Me.Height = maxAscent + maxDescent
            End Sub
            Private Sub New()
            End Sub
            Friend Sub New(ByVal c As Cell)
                lValue = New GeneralValueGraphical(c.lTable)
                ownerCell = c
                atomTimesImplied = New AtomOperator(c.lTable, OperatorTypeEnum.TimesImplied)
            End Sub
            ''' <summary>
            ''' With no request expression on the column, the cell value is copied as it is.
            ''' Otherwise the cell value must be a number or an array, and the expression must
            ''' evaluate; each failure writes to the cell's validation log and jumps to Failure. The
            ''' value shown is either the cell value with units attached or the product of the cell
            ''' value and the request value.
            ''' </summary>
            Public Sub Update()
                Dim arrayProp As ArrayPropertiesEnum
                showRQVExpression = ownerCell.Column.RQVExpression IsNot Nothing
                With ownerCell.lValue
                    If showRQVExpression Then
                        With ownerCell.Column.RQVExpression
                            If ownerCell.lValue.ValueType = ValueTypeEnum.Number OrElse ownerCell.lValue.ValueType = ValueTypeEnum.Array Then
                                If .Evaluate() Then
                                    Dim rqv As GeneralValue = .Value
                                    If ownerCell.lValue.ValueType = ValueTypeEnum.Array Then
                                        ' An array is allowed only if GetArrayProperties reports
                                        ' it as numeric.
                                        arrayProp = GeneralValue.GetArrayProperties(ownerCell.lValue, True)
                                        If (arrayProp And ArrayPropertiesEnum.Numeric) = 0 Then
                                            'not numeric array
                                            showRQVExpression = False
                                            ownerCell.lValidationLog = "Column request for value expression not compatible: cell value is an array with non-numeric elements."
                                            GoTo Failure
                                        End If
                                    End If
                                    'numeric or scalar
                                    If rqv.Number = 1 AndAlso rqv.Units IsNot Nothing Then
                                        If ownerCell.lValue.ValueType = ValueTypeEnum.Number AndAlso ownerCell.lValue.Units Is Nothing Then
                                            'value currently has no units;
                                        ElseIf ownerCell.lValue.ValueType = ValueTypeEnum.Array AndAlso arrayProp = ArrayPropertiesEnum.Numeric Then
                                            'value currently has no units;
                                        Else
                                            GoTo MultiplyRqv
                                        End If
                                        showRQVExpression = False
                                        GeneralValue.SetUnits(ownerCell.lValue, rqv.Units)
                                        GeneralValue.Assign(ownerCell.lValue, Me.lValue)
                                        GoTo Success
                                    End If
                                    'otherwise the cell value and RQV must be multiplied
MultiplyRqv:
                                    Dim vld As String = ""
                                    ' Operate writes the product into the display value and puts
                                    ' any error message into vld; on success the request
                                    ' expression is drawn after the value.
                                    If GeneralValue.Operate(ownerCell.lValue, OperatorTypeEnum.TimesImplied, rqv, Me.lValue, vld) Then
                                        showRQVExpression = True
                                    Else
                                        showRQVExpression = False
                                        ownerCell.lValidationLog = "Column request for value expression not compatible: " & vld
                                        GoTo Failure
                                    End If
                                Else
                                    'Expression not evaluated
                                    showRQVExpression = False
                                    ownerCell.lValidationLog = "Column request for value expression not evaluated: " & .ValidationLog
                                    GoTo Failure
                                End If
                            Else
                                'cell value is not a numeric or array
                                showRQVExpression = False
                                ownerCell.lValidationLog = "Column request for value expression not compatible: cell value is not numeric or array."
                                GoTo Failure
                            End If
                        End With
                    Else
                        GeneralValue.Assign(ownerCell.lValue, Me.lValue)
                    End If
                End With
' Both exits mark the value as updated, so Measure does not call Update again until Invalidate is
' called. Failure puts the "(?)" error into both the cell value and the display copy.
Success:
                isUpdated = True
                Exit Sub
Failure:
                isUpdated = True
                With ownerCell.lValue
                    .SetError("(?)")
                    lValue.SetError("(?)")
                End With
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' A rectangle of cells between an anchor cell and a corner cell, which may lie in either
    ''' direction from each other. Layout stores the indices normalized to upper-left and
    ''' lower-right, so every index-based member works the same way whichever direction the range
    ''' was dragged.
    ''' </summary>
    Public Class CellRange
        Implements IEnumerable(Of RowColumnPair)

        Private lAnchor As Cell
        Private lBounds As RectangleF
        Private lCorner As Cell
        Public Enum DescriptorEnum
            None
            Multiple
            SingleCell
            SingleColumn
            SingleRow
        End Enum
        Private lDescriptor As DescriptorEnum
        Private lIndicesUpperLeft As RowColumnPair
        Private lIndicesLowerRight As RowColumnPair
        Private lTable As Table
#Region "Operators"
        ''' <summary>
        ''' Only the normalized indices are compared, so two ranges with anchor and corner swapped
        ''' are equal, and so are ranges from different tables that have the same indices.
        ''' </summary>
        Public Shared Operator =(ByVal rng0 As CellRange, ByVal rng1 As CellRange) As Boolean
            If Not rng0.lIndicesLowerRight = rng1.lIndicesLowerRight OrElse
                    Not rng0.lIndicesUpperLeft = rng1.lIndicesUpperLeft Then Return False
            Return True
        End Operator
        Public Shared Operator <>(ByVal rng0 As CellRange, ByVal rng1 As CellRange) As Boolean
            If rng0.lIndicesLowerRight <> rng1.lIndicesLowerRight OrElse
                rng0.lIndicesUpperLeft <> rng1.lIndicesUpperLeft Then Return True
            Return False
        End Operator
#End Region

#Region "Public Properties"
        Public ReadOnly Property Anchor As Cell
            Get
                Return lAnchor
            End Get
        End Property
        Public ReadOnly Property Bounds As RectangleF
            Get
                Return lBounds
            End Get
        End Property
        ''' <summary>
        ''' For example, rows 2 to 4 and columns 1 to 3 give 3 × 3 = 9 cells.
        ''' </summary>
        Public ReadOnly Property CellCount As Integer
            Get
                Return RowCount * ColumnCount
            End Get
        End Property
        Public ReadOnly Property ColumnCount As Integer
            Get
                Return lIndicesLowerRight.ColumnIndex - lIndicesUpperLeft.ColumnIndex + 1
            End Get
        End Property
        ''' <summary>
        ''' Setting Nothing falls back to the anchor, which makes a single cell. Setting the current
        ''' corner does nothing. Any real change runs Layout again.
        ''' </summary>
        Public Property Corner As Cell
            Get
                Return lCorner
            End Get
            Set(ByVal value As Cell)
                If value Is lCorner Then Exit Property
                If value Is Nothing Then value = lAnchor
                lCorner = value
                Layout(Me)
            End Set
        End Property
        Public ReadOnly Property Descriptor As DescriptorEnum
            Get
                Return lDescriptor
            End Get
        End Property
        Public ReadOnly Property IndicesUpperLeft As RowColumnPair
            Get
                Return lIndicesUpperLeft
            End Get
        End Property
        Public ReadOnly Property IndicesLowerRight As RowColumnPair
            Get
                Return lIndicesLowerRight
            End Get
        End Property
        ''' <summary>
        ''' Reads the range row by row: the quotient gives the row offset and the remainder the
        ''' column offset. With 3 columns and upper-left (2,1), index 5 gives quotient 1 and
        ''' remainder 2, which is (3,3). The index is not checked against CellCount.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As RowColumnPair
            Get
                Dim subtrahend As Integer, minuend As Integer = Math.DivRem(index, ColumnCount, subtrahend)
                Return New RowColumnPair(minuend + lIndicesUpperLeft.RowIndex, subtrahend + lIndicesUpperLeft.ColumnIndex)
            End Get
        End Property
        ''' <summary>
        ''' Both offsets are relative to the upper-left corner and are not checked against the
        ''' range.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal r As Integer, ByVal c As Integer) As RowColumnPair
            Get
                Return New RowColumnPair(r + lIndicesUpperLeft.RowIndex, c + lIndicesUpperLeft.ColumnIndex)
            End Get
        End Property
        Public ReadOnly Property RowCount As Integer
            Get
                Return lIndicesLowerRight.RowIndex - lIndicesUpperLeft.RowIndex + 1
            End Get
        End Property
        Public ReadOnly Property Table As Table
            Get
                Return lTable
            End Get
        End Property
#End Region
#Region "Public Functions"
        ''' <summary>
        ''' The check includes the edges on all four sides.
        ''' </summary>
        Public Shared Function Contains(ByVal rng As CellRange, ByVal rcp As RowColumnPair) As Boolean
            If rcp.RowIndex < rng.lIndicesUpperLeft.RowIndex OrElse rcp.RowIndex > rng.lIndicesLowerRight.RowIndex _
            OrElse rcp.ColumnIndex < rng.lIndicesUpperLeft.ColumnIndex OrElse rcp.ColumnIndex > rng.lIndicesLowerRight.ColumnIndex Then _
            Return False Else Return True
        End Function
        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of RowColumnPair) Implements System.Collections.Generic.IEnumerable(Of RowColumnPair).GetEnumerator
            Return New CellEnumerator(Me)
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New CellEnumerator(Me)
        End Function

        ''' <summary>
        ''' Elements 0 and 1 give the row and column of one corner, and elements 2 and 3 the other.
        ''' Only elements 2 and 3 are checked against the table's row and column counts. On failure,
        ''' errMsg is set and returnRange is left unchanged.
        ''' </summary>
        Public Shared Function GetFromClippedIndices(ByVal tbl As Table, ByVal indices As Integer(), ByRef returnRange As CellRange, ByRef errMsg As String) As Boolean
            If indices(2) > tbl.lRows.Count Then
                errMsg = "Row index too large."
                Return False
            End If
            If indices(3) > tbl.lColumns.Count Then
                errMsg = "Column index too large."
                Return False
            End If
            returnRange = New CellRange(tbl(indices(0), indices(1)), tbl(indices(2), indices(3)))
            Return True
        End Function
#End Region
#Region "Internal Functions"
        ''' <summary>
        ''' For example, anchor (5,2) and corner (3,4) give upper-left (3,2), lower-right (5,4) and
        ''' Multiple. The bounds are the union of the two cells' rectangles. The selection nub is
        ''' laid out again only when it is bound to this exact range object.
        ''' </summary>
        Friend Shared Sub Layout(ByVal rng As CellRange)
            Dim a As Cell = rng.lAnchor, c As Cell = rng.lCorner
            ' set the indices
            rng.lIndicesUpperLeft.RowIndex = Math.Min(a.RowIndex, c.RowIndex)
            rng.lIndicesUpperLeft.ColumnIndex = Math.Min(a.ColumnIndex, c.ColumnIndex)
            rng.lIndicesLowerRight.RowIndex = Math.Max(a.RowIndex, c.RowIndex)
            rng.lIndicesLowerRight.ColumnIndex = Math.Max(a.ColumnIndex, c.ColumnIndex)
            ' set the descriptor
            If a Is c Then
                rng.lDescriptor = DescriptorEnum.SingleCell
            ElseIf a.RowIndex = c.RowIndex Then
                rng.lDescriptor = DescriptorEnum.SingleRow
            ElseIf a.ColumnIndex = c.ColumnIndex Then
                rng.lDescriptor = DescriptorEnum.SingleColumn
            Else
                rng.lDescriptor = DescriptorEnum.Multiple
            End If
            ' now set the bounds
            rng.lBounds.X = Math.Min(a.Bounds.X, c.Bounds.X)
            rng.lBounds.Y = Math.Min(a.Bounds.Y, c.Bounds.Y)
            rng.lBounds.Width = Math.Max(a.Bounds.Right, c.Bounds.Right) - rng.lBounds.X
            rng.lBounds.Height = Math.Max(a.Bounds.Bottom, c.Bounds.Bottom) - rng.lBounds.Y
            ' update the selection nub if necessary
            If rng.lTable.lSelectionNub.BoundRange Is rng Then Table.Nub.Layout(rng.lTable.lSelectionNub)
        End Sub
#End Region
#Region "Constructors"
        Public Sub New(ByVal anchor As Cell)
            lTable = anchor.Table
            lAnchor = anchor
            ' lCorner starts as Nothing, so this assignment always gets past the setter's
            ' same-corner check and runs the first Layout.
            Me.Corner = anchor
        End Sub
        Public Sub New(ByVal anchor As Cell, ByVal corner As Cell)
            lTable = anchor.Table
            lAnchor = anchor
            Me.Corner = corner
        End Sub
#End Region

        ''' <summary>
        ''' A single cell shows one index pair; a larger range shows "upper-left:lower-right".
        ''' </summary>
        Public Overrides Function ToString() As String
            If lAnchor Is lCorner Then Return IndicesUpperLeft.ToString
            Return IndicesUpperLeft.ToString & ":" & IndicesLowerRight.ToString
        End Function


        ''' <summary>
        ''' Provides the functionality for enumerating over the cells in the Range.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class CellEnumerator
            Implements IEnumerator(Of RowColumnPair)

            ''' <summary>
            ''' i and j are the current row and column, and -1 means enumeration has not started.
            ''' The enumerator reads the owning range's indices on every step, so a change to the
            ''' range's layout during enumeration changes the order of the walk.
            ''' </summary>
            Private ownerRange As CellRange, i As Integer = -1, j As Integer = -1
            Public ReadOnly Property Current As RowColumnPair Implements IEnumerator(Of RowColumnPair).Current
                Get
                    Return New RowColumnPair(i, j)
                End Get
            End Property

            Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
                Get
                    Return New RowColumnPair(i, j)
                End Get
            End Property

            ''' <summary>
            ''' The first call jumps to the upper-left cell and returns True, since a range always
            ''' has at least one cell. After that, each call moves one column right, wraps to the
            ''' start of the next row at the right edge, and returns False after the lower-right
            ''' cell.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If i = -1 Then
                    Reset()
                    Return True
                End If
                If j = ownerRange.lIndicesLowerRight.ColumnIndex Then
                    If i = ownerRange.lIndicesLowerRight.RowIndex Then
                        Return False
                    End If
                    i += 1
                    j = ownerRange.lIndicesUpperLeft.ColumnIndex
                Else
                    j += 1
                End If
                Return True
            End Function

            Public Sub New(ByVal rng As CellRange)
                ownerRange = rng
            End Sub

            Public Sub Reset() Implements IEnumerator.Reset
                i = ownerRange.lIndicesUpperLeft.RowIndex
                j = ownerRange.lIndicesUpperLeft.ColumnIndex
            End Sub

            Private disposedValue As Boolean        ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                    End If
                End If
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Represents the set of cell ranges to which actions (such as delete) are applied.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CellRangeSelection
        Implements IEnumerable(Of CellRange)

        ''' <summary>
        ''' The ranges are kept in the order they were added; CycleToNext, CycleToPrevious and Last
        ''' rely on this order.
        ''' </summary>
        Private rangeList As New List(Of CellRange)({}), ownerTable As Table

        Public ReadOnly Property Count As Integer
            Get
                Return rangeList.Count
            End Get
        End Property

        ''' <summary>
        ''' True only when there is exactly one range and that range is a single cell.
        ''' </summary>
        Public ReadOnly Property IsSingleCellSelected As Boolean
            Get
                If rangeList.Count <> 1 OrElse rangeList(0).Descriptor <> Table.CellRange.DescriptorEnum.SingleCell Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Table.CellRange
            Get
                Return rangeList(index)
            End Get
        End Property

        Public Sub Add(ByVal rng As CellRange)
            AddInternal(rng, False)
        End Sub
        ''' <summary>
        ''' Does nothing while the table ignores selection requests. When the table is not in
        ''' cell-selection mode, or when replacing, the old selection is cleared, the active item
        ''' becomes the range's upper-left cell, and the mode switches to Cell. The nub is bound
        ''' only while there is exactly one range. SelectionChanged is raised after every add.
        ''' </summary>
        Private Sub AddInternal(ByVal rng As CellRange, ByVal replaceExisting As Boolean)
            If ownerTable.ignoreSelectionRequest Then Exit Sub
            ' The duplicate check compares indices. ReplaceWith skips it.
            If ownerTable.lSelectionDescriptor = SelectionDescriptorEnum.Cell AndAlso Not replaceExisting Then
                ' check to see if we're already selected; if so just exit
                For Each r As CellRange In rangeList
                    If rng = r Then Exit Sub
                Next
            End If
            If Not ownerTable.lSelectionDescriptor = SelectionDescriptorEnum.Cell OrElse replaceExisting Then
                ownerTable.ClearSelection()
                ownerTable.lActiveItem = ownerTable(rng.IndicesUpperLeft)
                ownerTable.lSelectionDescriptor = SelectionDescriptorEnum.Cell
            End If
            rangeList.Add(rng, False)
            If rangeList.Count = 1 Then
                ownerTable.lSelectionNub.BoundRange = rng
            Else
                ownerTable.lSelectionNub.BoundRange = Nothing
            End If
            ownerTable.OnSelectionChanged(New EventArgs)
        End Sub

        ''' <summary>
        ''' Only empties the list: no event is raised, and the selection mode and the nub are left
        ''' as they are.
        ''' </summary>
        Friend Sub Clear()
            rangeList.Clear()
        End Sub

        ''' <summary>
        ''' Returns true if the specified cell is contained within this set of cell ranges.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function Contains(ByVal c As Table.Cell) As Boolean
            ' Checks the ranges in list order and stops at the first one that contains the cell's
            ' indices.
            Dim ndx As RowColumnPair = c.Indices
            For Each rng As CellRange In rangeList
                If Table.CellRange.Contains(rng, ndx) Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Returns the first range, in list order, that contains the cell, or Nothing if none does.
        ''' </summary>
        Public Function GetContainingRange(ByVal c As Table.Cell) As Table.CellRange
            Dim ndx As RowColumnPair = c.Indices
            For Each rng As CellRange In rangeList
                If Table.CellRange.Contains(rng, ndx) Then Return rng
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of CellRange) Implements System.Collections.Generic.IEnumerable(Of CellRange).GetEnumerator
            Return CType(rangeList.GetEnumerator, IEnumerator(Of CellRange))
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return CType(rangeList.GetEnumerator, IEnumerator)
        End Function

        ''' <summary>
        ''' Wraps from the last range back to the first. A range that is not in the list gets index
        ''' -1 and so also returns the first range. The list must not be empty.
        ''' </summary>
        Public Function CycleToNext(ByVal rng As CellRange) As Table.CellRange
            Dim ndx As Integer = rangeList.IndexOf(rng)
            If ndx + 1 < rangeList.Count Then
                Return rangeList(ndx + 1)
            End If
            Return rangeList(0)
        End Function

        ''' <summary>
        ''' Wraps from the first range to the last. A range that is not in the list gets index -1,
        ''' which gives -2, so it returns the last range. The list must not be empty.
        ''' </summary>
        Public Function CycleToPrevious(ByVal rng As CellRange) As Table.CellRange
            Dim ndx As Integer = rangeList.IndexOf(rng)
            If ndx - 1 >= 0 Then
                Return rangeList(ndx - 1)
            End If
            Return rangeList.Last
        End Function

        Public Function IndexOf(ByVal rng As Table.CellRange) As Integer
            Return rangeList.IndexOf(rng)
        End Function

        Public Function Last() As Table.CellRange
            Return rangeList.Last
        End Function

        Public Sub New(ByVal tbl As Table)
            ownerTable = tbl
        End Sub

        ''' <summary>
        ''' Throws while the table ignores selection requests. Removing the last range sets the
        ''' selection mode back to None, and SelectionChanged is raised on every successful pop.
        ''' </summary>
        Public Function Pop() As Table.CellRange
            If ownerTable.ignoreSelectionRequest Then Throw New Exception
            Dim rng As CellRange = rangeList.Pop
            If Me.Count = 0 Then ownerTable.lSelectionDescriptor = SelectionDescriptorEnum.None
            ownerTable.OnSelectionChanged(New EventArgs)
            Return rng
        End Function

        ''' <summary>
        ''' Always clears the existing selection and makes rng the only range, even when the table
        ''' is already in cell-selection mode.
        ''' </summary>
        Public Sub ReplaceWith(ByVal rng As Table.CellRange)
            AddInternal(rng, True)
        End Sub
    End Class

End Class
End Namespace
