' Renders a two-dimensional array value as a grid of cells inside square brackets, or as the fixed
' text "[...]" when the parent expression asks for compact arrays. The constructor wraps each
' GeneralValue cell in a GeneralValueGraphical. Measure sizes every cell and fills the per-row
' ascent, per-row descent and per-column width arrays, and Draw reads those arrays to place the
' cells, so Measure must run before Draw. Clone copies the layout arrays and rebuilds each cell
' for the target expression.
Imports System.Drawing
Imports MainClassLibrary.MathExpressions

Namespace MathExpressions
  Friend Class AtomArray : Inherits Atom

    Public Overrides ReadOnly Property AtomType As AtomTypeEnum
      Get
        Return AtomTypeEnum.Array
      End Get
    End Property


    ''' <summary>
    ''' Uses the private constructor, which allocates nothing, so the bounds, the three layout
    ''' arrays and the cell grid are all set here; the layout arrays go through Array.Clone so the
    ''' two atoms do not share them, and each cell goes through its own Clone(expr).
    ''' </summary>
    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim arr As New AtomArray(expr)

      Match(Me, arr)

      arr.lColumnBound = Me.lColumnBound
      arr.lRowBound = Me.lRowBound
      arr.lColumnWidths = DirectCast(Me.lColumnWidths.Clone, Single())
      arr.lRowAscents = DirectCast(Me.lRowAscents.Clone, Single())
      arr.lRowDescents = DirectCast(Me.lRowDescents.Clone, Single())
      ReDim arr.lValues(arr.lRowBound, arr.lColumnBound)

      For r As Integer = 0 To arr.lRowBound
        For c As Integer = 0 To arr.lColumnBound
          arr.lValues(r, c) = Me.lValues(r, c).Clone(expr)
        Next
      Next

      Return arr
    End Function


    Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
      Dim anchor2, anchor3 As PointF
      Dim pLeft As PointF
      Dim size As Single

      If Me.ParentExpression.RenderArrayCompact Then
        anchor.Y -= Me.lAscent
        g.DrawString("[...]", Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default), pen.Brush, anchor, MathExpression.StringFormat)
      Else
        Dim font As Font = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default)

        anchor2 = anchor

        ' The width of "M" in the current font is the padding unit: half of it goes before the
        ' first column and above the first row, and each column width already carries one full
        ' unit from Measure.
        size = g.MeasureString("M", font, 0, MathExpression.StringFormat).Width

        anchor2.X += SubexpressionParenthetical.MeasureLeftParenWidth(Me, g, False, ParenTypeEnum.Bracket) + size / 2

        anchor3 = anchor2
        anchor3.Y -= Me.lAscent
        anchor3.Y += size / 2

        For r As Integer = 0 To Me.lRowBound
          anchor3.Y += Me.lRowAscents(r)

          For c As Integer = 0 To Me.lColumnBound
            pLeft = anchor3
            ' Cells are right-aligned in their column, leaving one padding unit at the right; e.g.
            ' column width 30, cell width 12 and unit 8 give an offset of 10, so the cell ends 8
            ' short of the column edge.
            pLeft.X += (Me.lColumnWidths(c) - Me.lValues(r, c).Width - size)

            Me.lValues(r, c).Draw(g, pLeft, pen)

            anchor3.X += Me.lColumnWidths(c)
          Next

          anchor3.X = anchor2.X

          anchor3.Y += Me.lRowDescents(r)
        Next

        SubexpressionParenthetical.DrawParens(Me.ParentExpression, Me.ExponentLevel, Me.Width, Me.Height, Me.Ascent, g, anchor, pen, False, ParenTypeEnum.Bracket)
      End If
    End Sub


    Friend Overrides Sub Measure(g As Graphics)
      Dim font As Font = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default)
      Dim r As Integer
      Dim c As Integer
      Dim v As GeneralValueGraphical
      Dim size As Single

      If Me.ParentExpression.RenderArrayCompact Then
        Me.Width = g.MeasureString("[...]", font, 0, MathExpression.StringFormat).Width
        Me.lAscent = TextRenderer.GetBaselineOffset(font, g)
        Me.Height = TextRenderer.GetMeasuredHeight(font)
      Else
        Me.Width = SubexpressionParenthetical.MeasureTotalParenWidth(Me, g, False, ParenTypeEnum.Bracket)

        size = g.MeasureString("M", font, 0, MathExpression.StringFormat).Width

        For r = 0 To Me.lRowBound
          For c = 0 To Me.lColumnBound
            v = Me.lValues(r, c)
            v.InvalidateSize()
            v.Measure(g)

            ' A row's ascent and descent are the maxima over its cells, and a column's width is
            ' the maximum over its cells of cell width plus one padding unit; column 0 and row 0
            ' seed those maxima.
            If c = 0 Then
              Me.lRowAscents(r) = v.Ascent
            Else
              Me.lRowAscents(r) = Math.Max(v.Ascent, Me.lRowAscents(r))
            End If

            If c = 0 Then
              Me.lRowDescents(r) = v.Descent
            Else
              Me.lRowDescents(r) = Math.Max(v.Descent, Me.lRowDescents(r))
            End If

            If r = 0 Then
              Me.lColumnWidths(c) = v.Width + size
            Else
              Me.lColumnWidths(c) = Math.Max(v.Width + size, Me.lColumnWidths(c))
            End If
          Next
        Next

        ' Reads row 0, so at least one row is assumed; with two rows of ascent 10 and descent 4
        ' and a unit of 8, the ascent is 18 and the height is 8 + 14 + 14 = 36.
        Me.lAscent = Me.lRowAscents(0) + size
        Me.Height = size 'Use font Size 

        For r = 0 To Me.lRowBound
          Me.Height += Me.lRowAscents(r) + Me.lRowDescents(r)
        Next

        For c = 0 To Me.lColumnBound
          Me.Width += Me.lColumnWidths(c)
        Next
      End If
    End Sub

    Private Sub New(mx As IExpression)
      MyBase.New(mx, "[array]")
    End Sub

    Friend Sub New(mx As IExpression, value As GeneralValue)
      MyBase.New(mx, "[array]")

      ' The bounds are inclusive upper indices, so each dimension holds bound + 1 entries.
      Me.lColumnBound = value.ArrayColumnBound
      Me.lRowBound = value.ArrayRowBound

      ReDim Me.lColumnWidths(Me.lColumnBound)
      ReDim Me.lRowAscents(Me.lRowBound)
      ReDim Me.lRowDescents(Me.lRowBound)
      ReDim Me.lValues(Me.lRowBound, Me.lColumnBound)

      For i As Integer = 0 To Me.lRowBound
        For j As Integer = 0 To Me.lColumnBound
          Dim v As GeneralValue = value(i, j)
          Me.lValues(i, j) = New GeneralValueGraphical(mx, v)
        Next
      Next
    End Sub

    Private lColumnBound As Integer

    Private lColumnWidths() As Single

    Private lRowBound As Integer

    Private lRowAscents() As Single

    Private lRowDescents() As Single

    Private lValues(,) As GeneralValueGraphical



  End Class
End Namespace
