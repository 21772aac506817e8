Imports System.Drawing

Namespace MathExpressions
  Friend Class AtomDate : Inherits Atom

    Public Overrides ReadOnly Property AtomType As AtomTypeEnum
      Get
        Return AtomTypeEnum.Date
      End Get
    End Property

    Public ReadOnly Property Value() As Date
      Get
        Return Me.date
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      ' The symbol-only constructor sets no date or format, so both are copied explicitly below.
      Dim ad As New AtomDate(expr, Me.lSymbol)

      Match(Me, ad)

      ad.date = Me.date

      ad.format = Me.format
      ad.hideQuotesInRenderer = Me.hideQuotesInRenderer

      Return ad
    End Function


    ''' <summary>
    ''' While editing, the raw typed text is measured. Otherwise the formatted date is measured, so
    ''' the width can change when editing ends.
    ''' </summary>
    Friend Overrides Sub Measure(g As Graphics)
      Dim f As Font
      Dim fm As FontManager.FontMetrics = Nothing
      '
      ' Get font to use in rendering the date value.
      ' 
      If Me.ParentExpression.IsUserEditing Then
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default, g, fm)
        '
        ' Expression is in edit mode, use the string the user is is entering in the expression.
        ' 
        Me.lSize = fm.MeasureString(Me.lSymbol)

      Else
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default, g, fm)

        Me.lSize = fm.MeasureString(Me.date.ToString(Me.format))
      End If
      '
      ' Estimate the "ascent" of the atom for rendering, typically the ascent is the height above
      ' the baseline for the atom but we are measuring text atoms differently.
      ' 
      Me.lAscent = TextRenderer.GetBaselineOffset(f, g)

      Me.isLayoutSaved = False
    End Sub

    Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
      Dim s As String = If(Me.ParentExpression.IsUserEditing, Me.lSymbol, Me.date.ToString(Me.format))
      anchor.Y -= Me.lAscent
      g.DrawString(s, Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default), pen.Brush, anchor, MathExpression.StringFormat)
      SaveCharLayouts(New RectangleF(anchor, Me.lSize))
    End Sub

    Friend Sub New(expr As IExpression, symbol As String)
      MyBase.New(expr, symbol)
    End Sub

    Friend Sub New(expr As IExpression, symbol As String, value As Date)
      MyBase.New(expr, symbol)
      ' This format is what Measure uses to display the value outside edit mode.
      Me.format = IO1.GetDateFormat(value)
      Me.date = value
    End Sub

    Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomDate) As Boolean
      Dim d As Date

      ' Surrounding "#" delimiters are removed for parsing, but the stored symbol keeps them.
      If Date.TryParse(s.Trim("#"c), d) Then
        returnAtom = New AtomDate(expr, s, d)
        Return True
      Else
        Return False
      End If
    End Function


    Private [date] As Date

    Private format As String

    Private hideQuotesInRenderer As Boolean

  End Class
End Namespace
