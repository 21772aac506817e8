' Holds a numeric literal or computed number, keeping both the typed text and the parsed Double.
' Measure, or SetSize when the layout comes from outside, chooses the format string that Draw and
' DrawRightJustified later use, so one of them must run before drawing. Parsed atoms keep
' applyFormat False and show their typed text while the user edits; GetNumberAtom builds computed
' results with applyFormat True and switches to AtomNumberScientific for far-out magnitudes.
Imports System.Drawing

Namespace MathExpressions
  Public Class AtomNumber : Inherits Atom

    Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return AtomTypeEnum.Number
      End Get
    End Property

    Friend Overridable ReadOnly Property IsScientific As Boolean
      Get
        Return False
      End Get
    End Property

    Public ReadOnly Property Number() As Double
      Get
        Return Me.lNumber
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim an As New AtomNumber(expr, Me.lSymbol, Me.lNumber, Me.applyFormat)

      Match(Me, an)

      an.format = Me.format

      Return an
    End Function


    Friend Overrides Sub Measure(g As Graphics)
      Dim f As System.Drawing.Font
      Dim fm As FontManager.FontMetrics = Nothing

      f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default, g, fm)

      ' Infinity is measured as character code 165 in the Greek font context, and that font is
      ' also the one whose baseline sets the ascent below.
      If Double.IsInfinity(Me.lNumber) Then
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Greek, g, fm)
        Me.lSize = fm.MeasureChar(Convert.ToChar(165))

      ElseIf Me.ParentExpression.IsUserEditing AndAlso Not Me.applyFormat Then
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default, g, fm)
        Me.lSize = fm.MeasureString(Me.lSymbol)

      Else
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default, g, fm)

        If Me.applyFormat Then
          Me.format = Me.ParentExpression.GetNumberFormat(Me.lNumber)
        Else
          ' Grouping separators and up to 15 decimal places, without trailing zeros.
          Me.format = "#,##0.###############"
        End If

        Me.lSize = fm.MeasureString(Me.lNumber.ToString(Me.format))
      End If
      '
      ' Estimate the "ascent" of the atom for rendering, typically the ascent is the height above
      ' the baseline for the atom but we are measuring text atoms differently.
      ' 
      Me.lAscent = TextRenderer.GetBaselineOffset(f, g)

      Me.isLayoutSaved = False
    End Sub

    ''' <summary>
    ''' Draws the same text Measure measured: the infinity sign, the typed text while editing, or
    ''' the formatted number.
    ''' </summary>
    Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
      Dim f As Font = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Default)
      Dim s As String
      If Double.IsInfinity(Me.lNumber) Then
        f = Me.ParentExpression.GetFont(Me.ExponentLevel, FontContextEnum.Greek)
        s = Convert.ToChar(165)
      ElseIf Me.ParentExpression.IsUserEditing AndAlso Not Me.applyFormat Then
        s = Me.lSymbol
      Else
        s = Me.lNumber.ToString(Me.format)
      End If
      anchor.Y -= Me.lAscent
      g.DrawString(s, f, pen.Brush, anchor, MathExpression.StringFormat)
      SaveCharLayouts(New RectangleF(anchor, Me.lSize))
    End Sub

    ''' <summary>
    ''' Draws the formatted number flush with the right edge of the size set by SetSize.
    ''' </summary>
    Friend Shared Sub DrawRightJustified(a As AtomNumber, g As Graphics, anchor As PointF, pen As Pen)
      Dim f As Font = a.ParentExpression.GetFont(a.ExponentLevel, FontContextEnum.Default)
      Dim s As String = a.lNumber.ToString(a.format)
      ' Shift right by the slack between the assigned width and the text width; e.g. width 50 and
      ' text 32 move the anchor 18.
      anchor.X += a.Width - g.MeasureString(s, f, 0, MathExpression.StringFormat).Width
      anchor.Y -= a.lAscent
      g.DrawString(s, f, pen.Brush, anchor, MathExpression.StringFormat)
    End Sub



    Friend Shared Function GetNumberAtom(expr As IExpression, number As Double) As AtomNumber
      Dim d As Double
      Dim s As String

      If Double.IsInfinity(number) OrElse Double.IsNaN(number) Then 'isNan is not a number
        Return New AtomNumber(expr, number.ToString, number, True)
      End If

      d = Math.Abs(number)

      ' Zero and magnitudes strictly between 0.001 and 1e9 stay plain; e.g. 2.5E10, or exactly
      ' 0.001, falls through to the format check.
      If d = 0 OrElse 0.001 < d AndAlso d < 1000000000 Then
        Return New AtomNumber(expr, number.ToString, number, True)
      End If

      s = expr.GetNumberFormat(number)
      ' Only the format "auto" selects scientific form; any other format keeps a plain AtomNumber.
      If s <> "auto" Then
        Return New AtomNumber(expr, number.ToString, number, True)
      Else
        Return New AtomNumberScientific(expr, number.ToString, number, True)
      End If
    End Function

    Protected Sub New(expr As IExpression, symbol As String, number As Double, applyFormat As Boolean)
      MyBase.New(expr, symbol)
      Me.applyFormat = applyFormat
      Me.lNumber = number
    End Sub


    ''' <summary>
    ''' Lets a caller impose ascent and size without measuring, while still fixing the format by the
    ''' same rule as Measure.
    ''' </summary>
    Friend Shared Sub SetSize(a As AtomNumber, ascent As Single, size As System.Drawing.SizeF)
      a.lAscent = ascent
      a.lSize = size
      '
      ' Determine the format that is used to convert the number to a string.
      ' 
      If a.applyFormat Then
        a.format = a.ParentExpression.GetNumberFormat(a.lNumber)
      Else
        a.format = "#,##0.###############"
      End If
    End Sub


    Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomNumber) As Boolean
      Dim d As Double

      ' A lone decimal point is accepted as 0 with symbol ".".
      If "." = s Then
        returnAtom = New AtomNumber(expr, s, 0, False)
        Return True
      End If

      ' An E in either case routes to scientific parsing with the text upper-cased and applyFormat
      ' False.
      If s.ToUpper().Contains("E") Then
        Return AtomNumberScientific.TryParse(expr, s.ToUpper(), False, returnAtom)
      End If

      If Double.TryParse(s, d) Then
        returnAtom = New AtomNumber(expr, s, d, False)
        Return True
      End If

      Return False
    End Function


    ''' <summary>
    ''' Read by AtomNumberScientific.Clone when rebuilding a copy.
    ''' </summary>
    Protected applyFormat As Boolean

    Private format As String = ""

    Public Const numberChars As String = ".0123456789"

    Private lNumber As Double

  End Class
End Namespace
