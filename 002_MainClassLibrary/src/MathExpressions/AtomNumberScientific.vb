Imports System.Drawing

Namespace MathExpressions
  Friend Class AtomNumberScientific : Inherits AtomNumber

    Friend Overrides Function Clone(expr As IExpression) As Atom
      ' The public constructor recomputes a normalised base and exponent from Number. The parsed
      ' ones are restored below, so for example "15E2" keeps base 15 and exponent 2.
      Dim ans As New AtomNumberScientific(expr, Me.lSymbol, Me.Number, Me.applyFormat)

      Match(Me, ans)

      ans.baseNumber = Me.baseNumber
      ans.exponent = Me.exponent

      ans.indexE = Me.indexE

      ' All four slots are copied together, but only once the first font has been set. The Font
      ' references are shared, not duplicated.
      If Me.fonts(0) IsNot Nothing Then
        For i As Integer = 0 To 3
          ans.fonts(i) = Me.fonts(i)
          ans.texts(i) = Me.texts(i)
          ans.widths(i) = Me.widths(i)
        Next
      End If
      Return ans
    End Function


    Friend Sub New(expr As IExpression, symbol As String, number As Double, applyFormat As Boolean)
      MyBase.New(expr, symbol, number, applyFormat)

      ' Log10(0) is negative infinity, so zero gets a fixed base 0 and exponent 1.
      If number = 0 Then
        Me.exponent = 1
        Me.baseNumber = 0
      Else
        ' Normalises so that 1 <= |base| < 10. For example, -45600 gives exponent 4 and base
        ' -4.56.
        Me.exponent = Math.Floor(Math.Log10(Math.Abs(number)))
        Me.baseNumber = number / (10 ^ Me.exponent)
      End If
    End Sub


    Private Sub New(expr As IExpression, symbol As String, baseNumber As Double, exponent As Integer, applyFormat As Boolean, indexE As Integer)
      ' The value is base times 10 to the exponent, so "1.5E3" gives 1500.
      MyBase.New(expr, symbol, baseNumber * (10 ^ exponent), applyFormat)

      Me.baseNumber = baseNumber
      Me.exponent = exponent
      Me.indexE = indexE
    End Sub


    Public Shared Function TryParse(expr As IExpression, s As String, applyFormat As Boolean, ByRef returnAtom As AtomNumber) As Boolean
      Dim d As Double
      Dim exp, index As Integer

      ' Only an upper-case "E" is found. AtomNumber.TryParse upper-cases the text first. An index
      ' of 0 or less rejects a missing or leading "E".
      index = s.IndexOf("E")

      If index <= 0 OrElse index = s.Length Then
        Return False
      End If

      ' The exponent must be an integer, so "1E2.5" fails. A trailing "E" fails because the empty
      ' exponent does not parse.
      If Double.TryParse(s.Substring(0, index), d) AndAlso Integer.TryParse(s.Substring(index + 1), exp) Then
        returnAtom = New AtomNumberScientific(expr, s, d, exp, applyFormat, index)
        Return True
      Else
        Return False
      End If
    End Function

    '
    ' A short list fonts needed to render a number in the expression.
    ' 
    Private fonts(3) As Font
    '
    ' The strings that are rendered.
    ' 
    Private texts(3) As String
    '
    ' The widths of the strings.
    ' 
    Private widths(3) As Single

    '
    ' The index of the "e" in the symbol that represents the number.
    ' The symbol may represent the number as 1.234x10^12 or as 1.234E12, this property indicates the
    ' position of the "e" in the latter case.
    ' 
    Private indexE As Integer

    Private baseNumber As Double
    Private exponent As Integer


    Friend Overrides ReadOnly Property IsScientific() As Boolean
      Get
        Return True
      End Get
    End Property

  End Class
End Namespace
