' Holds a fixed-length vector of doubles in a protected array sized by an upper bound at
' construction. It supplies indexed access, tolerance-based comparison, text formatting and
' parsing, and shared arithmetic helpers for the derived vector types. Most in-place changes (the
' indexer, Add, Subtract, Scale, the Assign overloads and TryParse) save a copy of the old values,
' write the new ones, and raise Validating. On Cancel they put the copy back and raise
' NotValidated; otherwise they raise Validated. The raisers do nothing while CausesValidation is
' off, and Negate and Clear skip them entirely. Comparisons use the larger EPS of the two
' operands, and most string parsing trims brackets and splits on commas.
Imports System.ComponentModel


''' <summary>
''' A vector class suitable for vectors of tranlations
''' </summary>
Public MustInherit Class VectorBase
    Implements System.IComparable, IValidation

    ''' <summary>
    ''' The array that holds the data values
    ''' </summary>
    Protected lArray() As Double

    ''' <summary>
    ''' The character string for the left bracket
    ''' </summary>
    Public Const BracketLeftChar As String = "["

    ''' <summary>
    ''' The character string for the right bracket
    ''' </summary>
    Public Const BracketRightChar As String = "]"

    ''' <summary>
    ''' A character string for brackets, parentheses, and square backets that is appropriate for a Char array in StringToVectorBase
    ''' </summary>
    Public Const BracketTrimCharsStr As String = "(){}[]"

    ''' <summary>
    ''' Returns a new Char array on every call, for use with String.Trim.
    ''' </summary>
    Public Shared ReadOnly Property BracketTrimChars() As Char()
        Get
            Return BracketTrimCharsStr.ToCharArray
        End Get
    End Property

    ''' <summary>
    ''' False unless set, so vectors built with the one-argument constructor raise no validation
    ''' events.
    ''' </summary>
    Private lCausesValidation As Boolean
    Public Property CausesValidation() As Boolean Implements IValidation.CausesValidation
        Get
            Return lCausesValidation
        End Get
        Set(ByVal value As Boolean)
            lCausesValidation = value
        End Set
    End Property

    ''' <summary>
    ''' Tolerance for the comparison operators, CompareTo and Eq; comparing two vectors takes the
    ''' larger of their values.
    ''' </summary>
    Private lEPS As Double = 0.000001
    Public Property EPS() As Double
        Get
            Return lEPS
        End Get
        Set(ByVal value As Double)
            lEPS = value
        End Set
    End Property

    Default Public Property Item(ByVal index As Integer) As Double
        Get
            Return lArray(index)
        End Get
        Set(ByVal Value As Double)
            ' Typed Object, so Cancel and oldvalue are looked up at run time.
            Dim vea As Object
            If lCausesValidation Then
                ' The old value is a copy of the whole array while the new value is the single
                ' element; on Cancel only the element at index is restored from that copy.
                vea = New ValidatingEventArgs(lArray.Clone, Value)
                lArray(index) = Value
                Call Me.OnValidating(vea)
                If vea.Cancel Then
                    lArray(index) = vea.oldvalue(index)
                    Call Me.OnNotValidated(vea)
                Else
                    Me.OnValidated(vea)
                End If
            Else
                lArray(index) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The constructors take this upper bound, not a length: RowBound 2 means three elements.
    ''' </summary>
    Public ReadOnly Property RowBound() As Integer
        Get
            Return lArray.Length - 1
        End Get
    End Property

    ''' <summary>
    ''' Orders lexicographically, skipping elements within the larger EPS: (1, 2.0000001) and (1, 2)
    ''' compare as 0, while (1, 3) is greater than (1, 2). CType throws if obj is not a VectorBase,
    ''' and other needs at least as many elements as this vector.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim other As VectorBase = CType(obj, VectorBase)
        Dim eps As Double = Math.Max(Me.EPS, other.EPS)
        For i As Integer = 0 To RowBound
            If Math.Abs(Me(i) - other(i)) > eps Then
                If Me(i) > other(i) Then
                    Return 1
                ElseIf Me(i) < other(i) Then
                    Return -1
                End If
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' ReDim takes an upper bound, so New(2) gives three zero elements.
    ''' </summary>
    Public Sub New(ByVal RowBound As Integer)
        ReDim lArray(RowBound)
    End Sub

    Public Sub New(ByVal rowBound As Integer, ByVal causesValidation As Boolean)
        ReDim lArray(rowBound)
        lCausesValidation = causesValidation
    End Sub

    Public Event NotValidated As ValidatingEventHandler Implements IValidation.NotValidated

    ''' <summary>
    ''' With validation off all three raisers do nothing, so Add, Scale and the rest still change
    ''' values but no handler can cancel them.
    ''' </summary>
    Protected Overridable Sub OnNotValidated(ByVal e As ValidatingEventArgs)
        If lCausesValidation Then RaiseEvent NotValidated(Me, e)
    End Sub

    Public Event Validating As ValidatingEventHandler Implements IValidation.Validating

    Protected Overridable Sub OnValidating(ByVal e As ValidatingEventArgs)
        If lCausesValidation Then RaiseEvent Validating(Me, e)
    End Sub

    Public Event Validated As ValidatingEventHandler Implements IValidation.Validated

    Protected Overridable Sub OnValidated(ByVal e As EventArgs)
        If lCausesValidation Then RaiseEvent Validated(Me, e)
    End Sub

    Public Overrides Function ToString() As String
        Return ToString("")
    End Function

  Public Overloads Function ToString(ByVal format As String) As String
        Return ToString(format, ", ")
    End Function

    Public Overloads Function ToString(ByVal format As String, ByVal delimiter As String) As String
        ' Commas are removed from the format before it is applied to each element, and "auto"
        ' picks a format per element through GetNumberFormat.
        Dim f1 As String = format.Replace(",", "")
        Dim s As String = ""
        ' With vbLf as the delimiter the brackets are left out, so elements are listed one per
        ' line; (1, 2.5) with format "" gives "[1, 2.5]".
        If delimiter <> vbLf Then
            s &= BracketLeftChar
        End If
        For i As Integer = 0 To RowBound
            If format = "auto" Then
                f1 = GetNumberFormat(lArray(i))
            End If
            s &= lArray(i).ToString(f1) & delimiter
        Next
        ' Cuts off the delimiter added after the last element.
        s = s.Substring(0, s.Length - delimiter.Length)
        If delimiter <> vbLf Then
            s &= BracketRightChar
        End If
        Return s
    End Function


    ''' <summary>
    ''' Assumes that this vector contains distances in fromUnits and returns a string formatted in toUnits
    ''' </summary>
    ''' <param name="fromUnits">Units this vector is in</param>
    ''' <param name="toUnits">Units this string will be in</param>
    Public Overloads Function ToString(ByVal format As String, ByVal fromUnits As Units, ByVal toUnits As Units) As String
        ' Without target units the plain formatter is used; otherwise an empty format falls back
        ' to a signed scientific format with sixteen decimals, and each element is converted from
        ' fromUnits to toUnits by Units.GetFormattedString.
        If toUnits Is Nothing Then
            Return Me.ToString(format)
        End If
        Dim f1 As String = format.Replace(",", "")
        If f1 = "" Then f1 = "+0.0000000000000000E+000;-0.0000000000000000E+000"
        Dim s As String = BracketLeftChar
        For i As Integer = 0 To RowBound
            If format = "auto" Then
                f1 = GetNumberFormat(lArray(i))
            End If
            s &= Units.GetFormattedString(lArray(i), fromUnits, toUnits, f1) & ", "
        Next
        ' Drops the final ", " before closing the bracket.
        s = s.Substring(0, s.Length - 2) & BracketRightChar
        Return s
    End Function

    ''' <summary>
    ''' Equal when every element of a is within the larger EPS of b's, so with tolerance 1e-6 the
    ''' values 0 and 0.0000009 match; this equality is not transitive, and b needs at least a's
    ''' element count.
    ''' </summary>
    Public Shared Operator =(ByVal a As VectorBase, ByVal b As VectorBase) As Boolean
        Dim eps As Double = Math.Max(a.EPS, b.EPS)
        For i As Integer = 0 To a.RowBound
            If Math.Abs(a(i) - b(i)) > eps Then Return False
        Next
        Return True
    End Operator

    Public Shared Operator <>(ByVal a As VectorBase, ByVal b As VectorBase) As Boolean
        Dim eps As Double = Math.Max(a.EPS, b.EPS)
        For i As Integer = 0 To a.RowBound
            If Math.Abs(a(i) - b(i)) > eps Then Return True
        Next
        Return False
    End Operator

    ''' <summary>
    ''' Same lexicographic rule as CompareTo: the first element that differs beyond tolerance
    ''' decides, and vectors equal within tolerance are neither greater nor less.
    ''' </summary>
    Public Shared Operator >(ByVal a As VectorBase, ByVal b As VectorBase) As Boolean
        Dim eps As Double = Math.Max(a.EPS, b.EPS)
        For i As Integer = 0 To a.RowBound
            If Math.Abs(a(i) - b(i)) > eps Then
                Return a(i) > b(i)
            End If
        Next
        Return False
    End Operator

    Public Shared Operator <(ByVal a As VectorBase, ByVal b As VectorBase) As Boolean
        Dim eps As Double = Math.Max(a.EPS, b.EPS)
        For i As Integer = 0 To a.RowBound
            If Math.Abs(a(i) - b(i)) > eps Then
                Return a(i) < b(i)
            End If
        Next
        Return False
    End Operator

    ''' <summary>
    ''' Adds the vector called v to the vector called toVector
    ''' </summary>
    Public Shared Function Add(ByVal v As VectorBase, ByVal toVector As VectorBase) As Boolean
        ' The old values are saved before toVector changes in place, so Validating handlers see
        ' the sum and Cancel can put the saved array back; v needs at least as many elements as
        ' toVector.
        Dim oldValuesArray() As Double = toVector.lArray.Clone
        For i As Integer = 0 To toVector.RowBound
            toVector.lArray(i) += v(i)
        Next
        Dim vea As New ValidatingEventArgs(oldValuesArray, toVector.lArray)
        toVector.OnValidating(vea)
        If vea.Cancel Then
            toVector.lArray = vea.OldValue
            toVector.OnNotValidated(vea)
            Return False
        End If
        toVector.OnValidated(vea)
        Return True
    End Function

    ''' <summary>
    ''' Does not copy the EPS
    ''' </summary>
    Public Shared Function Assign(ByVal source As VectorBase, ByVal destination As VectorBase) As Boolean
        ' Copies as many elements as destination holds, so source needs at least that many; EPS
        ' and CausesValidation are not copied, and without validation the copy always succeeds and
        ' raises no events.
        If destination.lCausesValidation Then
            Dim vea As New ValidatingEventArgs(destination.lArray.Clone, source.lArray.Clone)
            For i As Integer = 0 To destination.RowBound
                destination.lArray(i) = source.lArray(i)
            Next
            destination.OnValidating(vea)
            If vea.Cancel Then
                destination.lArray = vea.OldValue
                destination.OnNotValidated(vea)
                Return False
            Else
                destination.OnValidated(vea)
                Return True
            End If
        Else
            For i As Integer = 0 To destination.RowBound
                destination.lArray(i) = source.lArray(i)
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Assigns this vector's elements to those of the array (in row order) until either the array or vector are full
    ''' </summary>
    Public Shared Function Assign(ByVal destination As VectorBase, ByVal ParamArray values() As Double) As Boolean
        ' Called as Assign(v, 1, 2, 3); each value goes to the element of the same index, and
        ' elements past the last value keep their contents.
        If destination.lCausesValidation Then
            Dim vea As New ValidatingEventArgs(destination.lArray.Clone, values)
            For i As Integer = 0 To values.Length - 1     'don't want to go past the end of either vector
                destination.lArray(i) = values(i)
            Next
            destination.OnValidating(vea)
            If vea.Cancel Then
                destination.lArray = vea.OldValue
                destination.OnNotValidated(vea)
                Return False
            Else
                destination.OnValidated(vea)
                Return True
            End If
        Else
            For i As Integer = 0 To values.Length - 1     'don't want to go past the end of either vector
                destination.lArray(i) = values(i)
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Assigns destination's elements to those of the source array (in row order) until either the source array or vector is full
    ''' </summary>
    Public Shared Function Assign(ByVal source() As Double, ByVal destination As VectorBase) As Boolean
        If destination.lCausesValidation Then
            Dim vea As New ValidatingEventArgs(destination.lArray.Clone, source)
            ' Extra source elements beyond destination's length are ignored.
            For i As Integer = 0 To destination.RowBound    'don't want to go past the end of either vector
                destination.lArray(i) = source(i)
            Next
            destination.OnValidating(vea)
            If vea.Cancel Then
                destination.lArray = vea.OldValue
                destination.OnNotValidated(vea)
                Return False
            Else
                destination.OnValidated(vea)
                Return True
            End If
        Else
            For i As Integer = 0 To destination.RowBound    'don't want to go past the end of either vector
                destination.lArray(i) = source(i)
            Next
            Return True
        End If
    End Function

    Public Shared Sub Clear(ByVal v As VectorBase)
        ' ReDim without Preserve puts in a new zero-filled array of the same length and raises no
        ' events.
        ReDim v.lArray(v.RowBound)
    End Sub

    Public Shared Function Clone(ByVal v As VectorBase) As VectorBase
        ' Matches the exact runtime type, so a class derived from Vector2d, Vector3d or Vector
        ' falls through to NotSupportedException.
        Select Case v.GetType
            Case GetType(Vector2d)
                Return CType(v, Vector2d).Clone
            Case GetType(Vector3d)
                Return CType(v, Vector3d).Clone
            Case GetType(Vector)
                Return CType(v, Vector).Clone
            Case Else
                Throw New NotSupportedException("Clone not supported for type '" & v.GetType.ToString & "'.")
        End Select
    End Function

  Public Shared Function ConvertFrom(ByVal s As String) As Vector
        ' "[1, 2, 3]" becomes a Vector of row bound 2; any non-numeric piece returns Nothing, and
        ' CDbl parses with the current culture.
        Dim sb() As String = s.Trim(BracketTrimChars).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If Array.TrueForAll(sb, AddressOf Math1.IsNumericString) Then
            Dim v As New Vector(sb.Length - 1)
            For i As Integer = 0 To v.RowBound
                v.lArray(i) = CDbl(sb(i))
            Next
            Return v
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Creates a new Vector object from an input string, with default units defaultUnits and output units toUnits
    ''' </summary>
    Public Shared Function ConvertFrom(ByVal s As String, ByVal defaultUnits As Object, ByVal toUnits As Object) As Vector
        ' Without default units the plain parser is used; otherwise each piece is converted by
        ' Units.TryParse straight into the new vector, and the first failure returns Nothing.
        If defaultUnits Is Nothing Then
            Return ConvertFrom(s)
        Else
            Dim sb() As String = s.Trim(BracketTrimChars).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim v As New Vector(sb.Length - 1)
            For i As Integer = 0 To v.RowBound
                If Units.TryParse(sb(i), defaultUnits, toUnits, v.lArray(i)) = False Then Return Nothing
            Next
            Return v
        End If
    End Function

    Public Shared Function Distance(ByVal v0 As VectorBase, ByVal v1 As VectorBase) As Double
        ' Unlike Vector3d.Distance, this overload throws ArgumentException when the element counts
        ' differ.
        If v0.RowBound <> v1.RowBound Then
            Throw New ArgumentException("Row bounds must be equal")
        Else
            Dim result As Double
            For i As Integer = 0 To v0.RowBound
                result += (v0(i) - v1(i)) ^ 2
            Next
            Return Math.Sqrt(result)
        End If
    End Function

    Public Shared Function Dot(ByVal a As VectorBase, ByVal b As VectorBase) As Double
        Dim result As Double
        ' Sums over a's elements, so b needs at least as many.
        For i As Integer = 0 To a.RowBound
            result += a(i) * b(i)
        Next
        Return result
    End Function

  Public Shared Function Dot(ByVal a As VectorBase, ByVal b() As VectorBase) As Double()
    ' c(j) is the dot product of a with b(j); an empty b gives an empty result.
    Dim c(b.Length - 1) As Double

    For j As Integer = 0 To c.Length - 1
      For i As Integer = 0 To a.RowBound
        c(j) += a(i) * b(j)(i)
      Next
    Next
    Return c
  End Function

  Public Shared Function Eq(ByVal v0 As VectorBase, ByVal v1 As VectorBase, Optional ByVal EPS As Double = 0) As Boolean
        ' An EPS of 0 means v0's own tolerance rather than the larger of the two, so this argument
        ' cannot request an exact comparison.
        If EPS = 0 Then EPS = v0.lEPS
        For i As Integer = 0 To v0.RowBound
            If Math.Abs(v1(i) - v0(i)) > EPS Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the inner array
    ''' </summary>
    Public Shared Function GetArray(ByVal v As VectorBase) As Double()
        ' Array.Clone gives a new array, so changing the result leaves the vector untouched.
        Return v.lArray.Clone
    End Function

    Public Shared Function GetNumberFormat(ByVal number As Double) As String
        ' The base-10 exponent picks the decimals, and zero is given exponent 0 because its
        ' logarithm is negative infinity. Cases run in order: 500 (2.7) gives "0", 50 (1.7) "0.0",
        ' 5 (0.7) "0.00", 0.05 (-1.3) "0.000", 0.005 (-2.3) "0.0000", and exponents above 10 or
        ' below -3 give scientific notation.
        Dim mag As Single = CType(Math.Log10(Math.Abs(number)), Single)
        Dim s As String = ""
        If number = 0 Then mag = 0
        Select Case mag
            Case Is > 10
                s = "0.000e+00"
            Case Is > 2
                s = "0"
            Case Is > 1
                s = "0.0"
            Case -1 To 1
                s = "0.00"
            Case Is < -3
                s = "0.000e+00"
            Case Is < -2
                s = "0.0000"
            Case Is < -1
                s = "0.000"
        End Select
        Return s
    End Function

    Public Shared Function IsInfiniteOrNaN(ByVal v As VectorBase) As Boolean
        For i As Integer = 0 To v.RowBound
            ' Returns True as soon as any element is infinite or NaN.
            If Math1.IsInfiniteOrNaN(v.lArray(i)) Then Return True
        Next
        Return False
    End Function

    Public Shared Function IsValidString(ByVal source As String, ByVal rowBound As Integer) As Boolean
        ' Needs every piece numeric and at least rowBound + 1 pieces, so extra elements pass: "1,
        ' 2" fails for rowBound 2 while "1, 2, 3, 4" passes.
        Dim sb() As String = source.Trim(BracketTrimChars).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If Array.TrueForAll(sb, AddressOf Math1.IsNumericString) AndAlso _
        sb.Length > rowBound Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tests whether a string passed as s has a length at least as large as that of rowBound and whether it can be converted to a Vector using a defaultUnits
    ''' </summary>
    ''' <param name="rowBound">Minimum number of acceptable elements</param>
    ''' <param name="defaultUnits">Ignored if Nothing</param>
    Public Shared Function IsValidString(ByVal s As String, ByVal rowBound As Integer, ByVal defaultUnits As Object) As Boolean
        If defaultUnits Is Nothing Then
            Return IsValidString(s, rowBound)
        Else
            Dim d As Double
            Dim sb() As String = s.Trim(BracketTrimChars).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' Only the first rowBound + 1 pieces are parsed, with defaultUnits as both source and
            ' target, and the parsed value is discarded.
            If sb.Length > rowBound Then
                For i As Integer = 0 To rowBound
                    If Units.TryParse(sb(i), defaultUnits, defaultUnits, d) = False Then Return False
                Next
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Euclidean length: (3, 4, 0) gives 5.
    ''' </summary>
    Public Shared Function Magnitude(ByVal v As VectorBase) As Double
        Dim result As Double
        For i As Integer = 0 To v.RowBound
            result += v.lArray(i) ^ 2
        Next
        Return Math.Sqrt(result)
    End Function

    ''' <summary>
    ''' Negates this vector's elements
    ''' </summary>
    Public Shared Sub Negate(ByVal v As VectorBase)
        ' Changes the vector in place without raising validation events.
        For i As Integer = 0 To v.RowBound
            v.lArray(i) *= -1
        Next
    End Sub

    ''' <summary>
    ''' Scales the vector and fires the relevant events
    ''' </summary>
    ''' <param name="v">The vector object to scale</param>
    Public Shared Sub Scale(ByVal v As VectorBase, ByVal scaleFactor As Double)
        ' Being a Sub, a cancelled scale shows only through NotValidated and the restored values.
        Dim oldValues As Double() = v.lArray.Clone
        For i As Integer = 0 To v.lArray.Length - 1
            v.lArray(i) *= scaleFactor
        Next
        Dim vea As New ValidatingEventArgs(oldValues, v.lArray.Clone)
        v.OnValidating(vea)
        If vea.Cancel Then
            v.lArray = vea.OldValue
            v.OnNotValidated(vea)
        Else
            v.OnValidated(vea)
        End If
    End Sub

    ''' <summary>
    ''' Subtracts the vector called v from the vector called fromVector
    ''' </summary>
    Public Shared Function Subtract(ByVal v As VectorBase, ByVal fromVector As VectorBase) As Boolean
        ' Works like Add: the difference is written first, then validated, and the saved copy is
        ' restored on Cancel.
        Dim oldValuesArray() As Double = fromVector.lArray.Clone
        For i As Integer = 0 To fromVector.RowBound
            fromVector.lArray(i) -= v(i)
        Next
        Dim vea As New ValidatingEventArgs(oldValuesArray, fromVector.lArray)
        fromVector.OnValidating(vea)
        If vea.Cancel Then
            fromVector.lArray = vea.OldValue
            fromVector.OnNotValidated(vea)
            Return False
        End If
        fromVector.OnValidated(vea)
        Return True
    End Function

    Public Shared Function Transpose(ByVal v As VectorBase) As Matrix
        ' A single-row matrix with row bound 0 and column bound equal to the vector's row bound.
        Dim m As Matrix = New Matrix(0, v.RowBound)
        For i As Integer = 0 To v.RowBound
            m(0, i) = v(i)
        Next i
        Return m
    End Function

    Public Shared Function TryParse(ByVal source As String, ByRef destination As VectorBase) As Boolean
        Dim sb() As String = source.Trim(BracketTrimChars).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        ' Parses only when there is no destination or the string has at least as many pieces as
        ' destination has elements. Every piece must be numeric, but pieces past destination's
        ' length are not stored, so "[1, 2, 3, 4]" fills a three-element vector with 1, 2 and 3.
        If destination Is Nothing OrElse sb.Length > destination.RowBound Then
            If Array.TrueForAll(sb, AddressOf Math1.IsNumericString) Then
                If destination Is Nothing Then
                    ' A missing destination becomes a Vector sized to the piece count.
                    destination = New Vector(sb.Length - 1)
                End If
                If destination.lCausesValidation Then
                    Dim oldValues As Double() = destination.lArray.Clone
                    For i As Integer = 0 To destination.RowBound
                        destination.lArray(i) = CDbl(sb(i))
                    Next
                    Dim vea As New ValidatingEventArgs(oldValues, destination.lArray.Clone)
                    destination.OnValidating(vea)
                    If vea.Cancel Then
                        destination.lArray = vea.OldValue
                        destination.OnNotValidated(vea)
                        Return False
                    Else
                        destination.OnValidated(vea)
                        Return True
                    End If
                Else
                    For i As Integer = 0 To destination.RowBound
                        destination.lArray(i) = CDbl(sb(i))
                    Next
                    Return True
                End If
            End If
        End If
        ' Too few pieces or a non-numeric piece leave destination unchanged and return False.
        Return False
    End Function

    ''' <summary>
    ''' Convert source to Vector of row bound destination.RowBound and default units defaultUnits
    ''' </summary>
    Public Shared Function TryParse(ByVal source As String, ByRef destination As VectorBase, ByVal defaultUnits As Units, ByVal toUnits As Units) As Boolean
        Dim newVector As VectorBase = Nothing
        ' A missing destination takes the parsed vector's row bound, a mismatched bound returns
        ' False, and the values are copied through Assign so validation still applies.
        If Units.TryParse(source, defaultUnits, toUnits, False, newVector) = False Then Return False
        If destination Is Nothing Then
            destination = New Vector(newVector.RowBound)
        ElseIf newVector.RowBound <> destination.RowBound Then
            Return False
        End If
        Return VectorBase.Assign(newVector.lArray, destination)
    End Function

End Class
