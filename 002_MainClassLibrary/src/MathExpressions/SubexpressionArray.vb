' SubexpressionArray holds a bracketed grid of cells: ParseArray splits the flat tokens gathered
' during parsing into cells at commas and rows at semicolons, storing them row by row in one list.
' Measure computes per-row ascents and descents and per-column widths into arrays sized by
' ParseArray, Layout places each cell using them, and Draw relies on the anchors Layout set, so
' ParseArray, Measure and Layout must run in that order before Draw. When the owner renders arrays
' compactly, the grid is replaced by the text "[...]" in all three passes. Evaluate turns the
' cells into a two-dimensional value.
Imports System.Drawing
Namespace MathExpressions
'''<summary>
'''This class is used to store arrays in expression parsing. Unlike most subexpression classes,
'''sxp's atomleft and atomright properties are used during parsing. Once the object is created,
''' The lAtomLeft and lAtomRight fields are set to the enclosing brackets.
'''</summary>
Public Class SubexpressionArray
    Inherits SubexpressionParenthetical

    ''' <summary>
    ''' Per-row and per-column measurements, sized to rowBound and columnBound by ParseArray and
    ''' refilled by each Measure.
    ''' </summary>
    Private rowAscents() As Single
    Private rowDescents() As Single
    Private columnWidths() As Single
    ''' <summary>
    ''' Highest column and row indexes, zero-based, so a 2 by 3 array has rowBound 1 and columnBound
    ''' 2.
    ''' </summary>
    Private columnBound As Integer
    Private rowBound As Integer

    Friend Default ReadOnly Property Subexpressions(ByVal i As Integer, ByVal j As Integer) As Subexpression
        Get
            ' Cells are stored row-major; with columnBound 2, cell (1, 2) is item 1 * 3 + 2 = 5.
            Return lSubexpressions(i * (Me.columnBound + 1) + j)
        End Get
    End Property
    Public Overrides ReadOnly Property SubexpressionType As SubexpressionTypeEnum
        Get
            Return SubexpressionTypeEnum.Array
        End Get
    End Property
    Public Overrides Function CloneForEval() As Subexpression
        Dim cln As New SubexpressionArray(Me.lParentExpression, Me.ImpliedNegative)
        cln.lAtomLeft = Me.lAtomLeft
        cln.lAtomRight = Me.lAtomRight
        cln.columnBound = columnBound
        cln.rowBound = rowBound
        Dim sx As Subexpression
        For Each sx In Me.lSubexpressions
            ' Each cell is cloned through its own CloneForEval, in stored order, so indexing by
            ' row and column still holds in the clone.
            cln.lSubexpressions.Add(sx.CloneForEval, False)
        Next
        Return cln
    End Function
    Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
        If Me.lParentExpression.RenderArrayCompact Then
            Dim fontM As Font
            Dim drawAnchor As New PointF(anchor.X + Me.RelativeAnchor.X,
                                anchor.Y + Me.RelativeAnchor.Y)
            ' The stored anchor is on the baseline; moving up by the ascent gives the top-left
            ' corner DrawString expects.
            drawAnchor.Y -= lAscent
            fontM = Me.ParentExpression.GetFont(MyBase.ExponentLevel, FontContextEnum.Default)
            g.DrawString("[...]", fontM, pen.Brush, drawAnchor, MathExpression.StringFormat)
            Return
        End If
        MyBase.Draw(g, anchor, pen)
    End Sub
    ''' <summary>
    ''' Measures the cells as a grid, padded by half the width of "M" as AtomArray does: each row is
    ''' as tall as its tallest cell and each column as wide as its widest.
    ''' </summary>
    Friend Overrides Sub Measure(g As Graphics)
        Dim font As Font = Me.ParentExpression.GetFont(MyBase.ExponentLevel, FontContextEnum.Default)
        If Me.lParentExpression.RenderArrayCompact Then
            Me.Width = g.MeasureString("[...]", font, 0, MathExpression.StringFormat).Width
            Me.lAscent = TextRenderer.GetBaselineOffset(font, g, TextRenderer.OffsetReferenceEnum.Top)
            Me.Height = TextRenderer.GetMeasuredHeight(font)
            Return
        End If
        ' The width of "M" at this level is the padding unit used for rows, columns and the outer
        ' margin.
        Dim size As Single = g.MeasureString("M", font, 0, MathExpression.StringFormat).Width
        Me.Width = MeasureTotalParenWidth(Me, g, Me.ImpliedNegative, Me.ParenType)
        Me.Height = size
        For i As Integer = 0 To rowBound
            rowAscents(i) = 0 : rowDescents(i) = 0
            For j As Integer = 0 To columnBound
                Dim sx As Subexpression = Me(i, j)
                sx.Measure(g)
                rowAscents(i) = Math.Max(rowAscents(i), sx.Ascent)
                rowDescents(i) = Math.Max(rowDescents(i), sx.Descent)
                ' Column widths are reset only on the first row, so later rows keep the maximum
                ' over all rows.
                If i = 0 Then columnWidths(j) = 0
                columnWidths(j) = Math.Max(columnWidths(j), sx.Width + size)
            Next
            ' Height starts at one padding unit and adds each row's full height; with padding 10
            ' and rows of ascent 8 and 9 and descent 3 and 4, it is 10 + 11 + 13 = 34.
            Me.Height += GetRowHeight(i)
        Next
        For j As Integer = 0 To columnBound
            Me.Width += columnWidths(j)
        Next
        ' The baseline is the first row's ascent plus one padding unit; in the example above that
        ' is 18.
        Me.lAscent = rowAscents(0) + size
    End Sub

    ''' <summary>
    ''' Places the cells right-aligned in their columns, row below row.
    ''' </summary>
    Friend Overrides Sub Layout(g As Graphics, cursorPosition As PointF)
        ' Set before the compact check because compact drawing still places its text at this
        ' anchor.
        lRelativeAnchor = cursorPosition
        If Me.lParentExpression.RenderArrayCompact Then Return
        Dim size As Single = g.MeasureString("M", Me.ParentExpression.GetFont(MyBase.ExponentLevel, FontContextEnum.Default), 0, MathExpression.StringFormat).Width
        ' Cells start after the left bracket plus half a padding unit; y starts at the top of the
        ' box plus half a unit.
        Dim x0 As Single = cursorPosition.X + MeasureLeftParenWidth(Me, g, Me.ImpliedNegative, Me.ParenType) + size / 2
        Dim y As Single = cursorPosition.Y - Me.lAscent + size / 2
        For i As Integer = 0 To rowBound
            y += rowAscents(i)
            Dim x As Single = x0
            For j As Integer = 0 To columnBound
                Dim sx As Subexpression = Me(i, j)
                ' Right-aligns the cell: with a column width of 30 (widest cell 20 plus padding
                ' 10) and a cell 12 wide, it starts 8 in, so its right edge lines up with the
                ' widest cell's.
                sx.Layout(g, New PointF(x + columnWidths(j) - size - sx.Width, y))
                x += columnWidths(j)
            Next
            y += rowDescents(i)
        Next
    End Sub

    ''' <summary>
    ''' Evaluates every cell into an array value. A minus before the bracket negates the array.
    ''' </summary>
    Public Overrides Function Evaluate(ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
        Dim values(rowBound, columnBound) As GeneralValue
        For i As Integer = 0 To rowBound
            For j As Integer = 0 To columnBound
                values(i, j) = New GeneralValue
                ' Stops at the first cell that fails, leaving errorMessage as that cell set it.
                If Not DirectCast(Me(i, j), SubexpressionOperand).Evaluate(values(i, j), errorMessage) Then Return False
            Next
        Next
        returnValue.Array = values
        ' The whole array is multiplied by -1 through GeneralValue.Operate, writing the result
        ' back into returnValue.
        If Me.ImpliedNegative Then Return GeneralValue.Operate(GeneralValue.GetNew(-1.0), OperatorTypeEnum.Times, returnValue, returnValue, errorMessage)
        Return True
    End Function

    Friend Function GetRowHeight(rowIndex As Integer) As Single
        Return rowAscents(rowIndex) + rowDescents(rowIndex)
    End Function

    Friend Sub New(expr As IExpression, impliedNegative As Boolean)
        MyBase.New(expr, False, impliedNegative)
        MyBase.ParenType = ParenTypeEnum.Bracket
    End Sub
    ''' <summary>
    ''' For "[1, 2; 3, 4]" the children arrive as 1, comma, 2, semicolon, 3, comma, 4. Each comma
    ''' closes a cell; the semicolon closes a cell and a row and fixes columnBound at 1 from the
    ''' first row; the last cell is added after the loop, giving rowBound 1 and columnBound 1. A row
    ''' with a different cell count returns False with errorMessage set.
    ''' </summary>
    Friend Shared Function ParseArray(asx As SubexpressionArray, ByRef errorMessage As String) As Boolean
        Dim columnIndex As Integer = 0
        Dim firstRowCompleted As Boolean
        Dim sxp As SubexpressionParenthetical = New SubexpressionParenthetical(asx.ParentExpression, True, False)
        Dim op As AtomOperator
        Dim sxo As SubexpressionOperator
        Dim sxs As New List(Of Subexpression)(New Subexpression() {})
        ' The existing children are moved to a working list and the array is rebuilt from them, so
        ' the parse starts with no cells and zero bounds.
        sxs.AddRange(asx.lSubexpressions)
        asx.lSubexpressions.Clear()
        asx.columnBound = 0
        asx.rowBound = 0
        Dim sx As Subexpression

        For Each sx In sxs
            If sx.SubexpressionType = SubexpressionTypeEnum.Operator Then
                sxo = DirectCast(sx, SubexpressionOperator)
                op = sxo.Atom
                If op.OperatorType = OperatorTypeEnum.Comma Then
                    columnIndex += 1
                    asx.AddSubexpression(sxp)
                    sxp = New SubexpressionParenthetical(asx.ParentExpression, True, False)
                ElseIf op.OperatorType = OperatorTypeEnum.Semicolon Then
                    If firstRowCompleted Then
                        If asx.columnBound <> columnIndex Then
                            errorMessage = "Invalid array entry. " &
                                "The number of columns is different on different rows."
                            Return False
                        End If
                    Else
                        asx.columnBound = columnIndex
                    End If
                    firstRowCompleted = True
                    columnIndex = 0
                    asx.rowBound += 1
                    asx.AddSubexpression(sxp)
                    sxp = New SubexpressionParenthetical(asx.ParentExpression, True, False)
                Else
                    ' Operators other than comma and semicolon belong to the current cell's
                    ' content.
                    sxp.AddSubexpression(sx)
                End If
            Else
                sxp.AddSubexpression(sx)
            End If
        Next
        ' The last cell has no closing comma or semicolon, so it is added here and its row checked
        ' against the first.
        asx.AddSubexpression(sxp)
        If Not firstRowCompleted Then
            asx.columnBound = columnIndex
        Else
            If asx.columnBound <> columnIndex Then
                errorMessage = "Invalid array entry. " &
                    "The number of columns is different on different rows."
                Return False
            End If
        End If
        ' Measurement arrays are sized only after a successful parse; Measure and Layout index
        ' them up to these bounds.
        ReDim asx.columnWidths(0 To asx.columnBound)
        ReDim asx.rowAscents(0 To asx.rowBound)
        ReDim asx.rowDescents(0 To asx.rowBound)
        Return True
    End Function
    Protected Friend Overrides Function Polish(ByRef transformedSubexpression As Subexpression) As Boolean
        MyBase.PolishSubexpressions()
    End Function
End Class
End Namespace
