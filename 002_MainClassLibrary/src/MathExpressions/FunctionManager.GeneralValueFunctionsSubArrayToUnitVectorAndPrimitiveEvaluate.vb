' Implements the expression evaluator's array-indexing, substring, transpose and unit-vector
' functions on GeneralValue operands, along with the dispatcher that runs a reflected primitive
' function. Each function checks its inputs, writes its answer into the ByRef returnValue and
' returns True, or sets errorMessage and returns False. The SubArray overloads call themselves to
' reduce special cases: a 1x1 subscript array is unwrapped to a scalar, and a negative scalar in
' the mixed case is expanded into an explicit index list. On the primitive side, Evaluate first
' offers the call to TryEvaluateArrayElements, which maps the function over the elements of an
' array argument by calling Evaluate back for each element. If no argument calls for that,
' Evaluate converts the arguments and invokes the method.
Namespace MathExpressions
Partial Public Class FunctionManager

#Region " User Defined Functions "

    Partial Private Class FunctionsGeneralValue

#Region " Functions with array arguments "

#Region " SubArray "

        ' SubArray(Array, Integer or Integer Array) returns Array

        Public Shared Function SubArray(ByVal array As GeneralValue, ByVal subscript As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' With one subscript, a scalar picks a column of a matrix or an element of a vector,
            ' and a vector picks several rows or columns. returnValue is written only after every
            ' check passes, so a False return leaves it unchanged while errorMessage says why.
            If array.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "First argument to function 'SubArray' must be an array."
                Return False
            End If

            If subscript.ValueType <> ValueTypeEnum.Array AndAlso subscript.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument to function 'SubArray' must be a number or an array."
                Return False
            End If

            ' A 1x1 array subscript is unwrapped and handled by the scalar branch below through
            ' recursion.
            If subscript.ValueType = ValueTypeEnum.Array Then
                If subscript.ArrayColumnBound = 0 AndAlso subscript.ArrayRowBound = 0 Then
                    ' If the subscript arg consists of only a single value, then
                    ' we can treat it like a scalar (i.e. Subscript is a 1x1 matrix)
                    Return SubArray(array, subscript(0, 0), returnValue, errorMessage)
                Else
                    ' Both bounds above zero means a full matrix, which cannot serve as a list of
                    ' indices.
                    If subscript.ArrayColumnBound > 0 AndAlso subscript.ArrayRowBound > 0 Then
                        errorMessage = "Subscript argument to function 'SubArray' must be a vector or a number."
                        Return False
                    End If

                    ' The subscript's orientation decides what is indexed: a column vector selects
                    ' rows and a row vector selects columns. For a 4x3 array (bounds 3,2), {0;2}
                    ' as a column gives a 2x3 result holding rows 0 and 2, while {0, 2} as a row
                    ' gives a 4x2 result holding columns 0 and 2.
                    Dim isColumnVector As Boolean = (subscript.ArrayRowBound > 0)
                    Dim length As Integer
                    If isColumnVector Then
                        length = subscript.ArrayRowBound
                    Else
                        length = subscript.ArrayColumnBound
                    End If
                    ' Bounds are inclusive upper bounds, so length+1 slots hold one row or column
                    ' per subscript element, while the other dimension keeps the source array's
                    ' full extent.
                    Dim subval As GeneralValue(,)
                    If isColumnVector Then
                        subval = New GeneralValue(length, array.ArrayColumnBound) {}
                    Else
                        subval = New GeneralValue(array.ArrayRowBound, length) {}
                    End If

                    ' m counts the subscript elements consumed so far and is the target row or
                    ' column in subval, so results follow subscript order and a repeated index
                    ' repeats that row or column.
                    Dim z As Integer, idx As Integer, m As Integer
                    Dim [enum] As IEnumerator = GeneralValue.GetArrayEnumerator(subscript)
                    While [enum].MoveNext
                        Dim gv As GeneralValue = DirectCast([enum].Current, GeneralValue)
                        If gv.Units IsNot Nothing Then
                            errorMessage = "Subscript argument must be unitless."
                            Return False
                        End If
                        ' CInt rounds, so comparing the rounded value back against the Double
                        ' rejects fractional subscripts such as 1.5 while letting 2.0 through.
                        idx = CInt(gv.Number)
                        If gv.Number <> idx Then
                            errorMessage = "Subscript argument must be an integer."
                            Return False
                        End If

                        If isColumnVector Then
                            ' Negative indices are rejected here too, with the same message as an
                            ' index past the end.
                            If idx < 0 OrElse idx > array.ArrayRowBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            For z = 0 To array.ArrayColumnBound
                                subval(m, z) = array(idx, z).Clone
                            Next
                        Else
                            If idx < 0 OrElse idx > array.ArrayColumnBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            For z = 0 To array.ArrayRowBound
                                subval(z, m) = array(z, idx).Clone
                            Next
                        End If
                        m += 1
                    End While
                    returnValue.Array = subval
                End If

            ElseIf subscript.ValueType = ValueTypeEnum.Number Then
                ' A scalar subscript must carry no units, just like each element of a vector
                ' subscript.
                If subscript.Units IsNot Nothing Then
                    errorMessage = "Subscript argument must be unitless."
                    Return False
                End If
                ' A subscript that rounds below zero (for example -1) returns the whole array, and
                ' the integer test is applied only afterwards. A fraction is therefore rejected
                ' only when it rounds to zero or more.
                Dim scriptVal As Integer = CInt(subscript.Number)
                If scriptVal < 0 Then
                    GeneralValue.Assign(array, returnValue)
                Else
                    If subscript.Number <> scriptVal Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    ' For a matrix with more than one row and column, a scalar selects a column.
                    ' With bounds (2,3) and subscript 1, the result is a 3x1 array taken from rows
                    ' 0..2 of column 1.
                    If array.ArrayColumnBound > 0 AndAlso array.ArrayRowBound > 0 Then
                        Dim matrix As GeneralValue(,) = New GeneralValue(array.ArrayRowBound, 0) {}
                        If scriptVal > array.ArrayColumnBound Then
                            errorMessage = "Subscript argument greater than size of vector."
                            Return False
                        End If
                        For i As Integer = 0 To array.ArrayRowBound
                            matrix(i, 0) = array(i, scriptVal).Clone
                        Next
                        returnValue.Array = matrix
                    Else
                        ' For a single column the scalar indexes rows, and the element itself, not
                        ' a 1x1 array, becomes the result. A single row, including a 1x1 array, is
                        ' indexed along its columns: row {10, 20, 30} with subscript 2 gives 30.
                        If array.ArrayRowBound > 0 Then
                            If scriptVal > array.ArrayRowBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            GeneralValue.Assign(array(scriptVal, 0), returnValue)
                        Else
                            If scriptVal > array.ArrayColumnBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            GeneralValue.Assign(array(0, scriptVal), returnValue)
                        End If
                    End If
                End If
            End If

            Return True
        End Function

        Public Shared Function SubArray(ByVal array As GeneralValue, ByVal subscript0 As GeneralValue, ByVal subscript1 As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' In the two-subscript form the first subscript addresses rows and the second columns.
            ' Scalars, vectors and the negative whole-dimension scalar can be mixed, and as before
            ' returnValue is written only on success.
            If array.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "First argument to function 'SubArray' must be an array."
                Return False
            End If

            If subscript0.ValueType <> ValueTypeEnum.Array AndAlso subscript0.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument to function 'SubArray' must be a number or an array."
                Return False
            End If
            If subscript1.ValueType <> ValueTypeEnum.Array AndAlso subscript1.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Third argument to function 'SubArray' must be a number or an array."
                Return False
            End If

            If subscript0.ValueType = ValueTypeEnum.Number AndAlso subscript1.ValueType = ValueTypeEnum.Number Then
                If subscript0.Units IsNot Nothing OrElse subscript1.Units IsNot Nothing Then
                    errorMessage = "Subscript argument must be unitless."
                    Return False
                End If
                ' Negative values are tested before the integer test, so a value that rounds below
                ' zero stands for the whole row or column range whatever its fraction.
                Dim i As Integer = CInt(subscript0.Number)
                Dim j As Integer = CInt(subscript1.Number)
                ' For bounds (2,3): (-1,-1) gives the whole array, (-1,2) gives column 2 as a 3x1
                ' array, (1,-1) gives row 1 as a 1x4 array, and (1,2) gives the single element.
                If i < 0 AndAlso j < 0 Then
                    GeneralValue.Assign(array, returnValue)
                ElseIf i < 0 Then
                    If subscript1.Number <> j Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    If j > array.ArrayColumnBound Then
                        errorMessage = "Subscript argument greater than size of vector."
                        Return False
                    End If
                    Dim column As GeneralValue(,) = New GeneralValue(array.ArrayRowBound, 0) {}
                    ' i is reused as the row counter because its subscript value is no longer
                    ' needed in this branch.
                    For i = 0 To array.ArrayRowBound
                        column(i, 0) = array(i, j).Clone
                    Next
                    returnValue.Array = column
                ElseIf j < 0 Then
                    If subscript0.Number <> i Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    If i > array.ArrayRowBound Then
                        errorMessage = "Subscript argument greater than size of vector."
                        Return False
                    End If
                    Dim row As GeneralValue(,) = New GeneralValue(0, array.ArrayColumnBound) {}
                    For j = 0 To array.ArrayColumnBound
                        row(0, j) = array(i, j).Clone
                    Next
                    returnValue.Array = row
                Else
                    If subscript0.Number <> i Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    If subscript1.Number <> j Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    If i > array.ArrayRowBound OrElse j > array.ArrayColumnBound Then
                        errorMessage = "Subscript argument greater than size of vector."
                        Return False
                    End If
                    GeneralValue.Assign(array(i, j), returnValue)
                End If

            ElseIf (subscript0.ValueType = ValueTypeEnum.Number AndAlso subscript1.ValueType = ValueTypeEnum.Array) OrElse
                    (subscript0.ValueType = ValueTypeEnum.Array AndAlso subscript1.ValueType = ValueTypeEnum.Number) Then
                ' arrayArg holds the vector subscript and numericalArg the scalar. isFirstArgArray
                ' is True when the vector addresses rows and the scalar a column, and False the
                ' other way round.
                Dim isFirstArgArray As Boolean
                Dim arrayArg, numericalArg As GeneralValue
                If subscript0.ValueType = ValueTypeEnum.Array Then
                    arrayArg = subscript0
                    numericalArg = subscript1
                    isFirstArgArray = True
                Else
                    numericalArg = subscript0
                    arrayArg = subscript1
                    isFirstArgArray = False
                End If

                ' A 1x1 vector is unwrapped, and the recursion keeps each subscript in its
                ' original position so the both-scalar branch applies.
                If arrayArg.ArrayColumnBound = 0 AndAlso arrayArg.ArrayRowBound = 0 Then
                    If isFirstArgArray Then
                        Return SubArray(array, arrayArg(0, 0), numericalArg, returnValue, errorMessage)
                    Else
                        Return SubArray(array, numericalArg, arrayArg(0, 0), returnValue, errorMessage)
                    End If
                End If

                If numericalArg.Units IsNot Nothing Then
                    errorMessage = "Subscript argument must be unitless."
                    Return False
                End If
                ' j is simply the scalar's rounded value. When the vector comes second, j is used
                ' as a row index despite its name.
                Dim j As Integer = CInt(numericalArg.Number)
                ' A negative scalar is replaced by an explicit column vector 0..bound covering its
                ' whole dimension, and the call is sent on to the vector-vector branch. For a 3x4
                ' array, rows {0,2} with column -1 builds {0;1;2;3} and yields a 2x4 result.
                If j < 0 Then
                    Dim gv As New GeneralValue
                    If isFirstArgArray Then
                        Dim array1 As GeneralValue(,) = New GeneralValue(array.ArrayColumnBound, 0) {}
                        For i As Integer = 0 To array.ArrayColumnBound
                            array1(i, 0) = GeneralValue.GetNew(CDbl(i))
                        Next
                        gv.Array = array1
                        Return SubArray(array, arrayArg, gv, returnValue, errorMessage)
                    Else
                        Dim array1 As GeneralValue(,) = New GeneralValue(array.ArrayRowBound, 0) {}
                        For i As Integer = 0 To array.ArrayRowBound
                            array1(i, 0) = GeneralValue.GetNew(CDbl(i))
                        Next
                        gv.Array = array1
                        Return SubArray(array, gv, arrayArg, returnValue, errorMessage)
                    End If
                ElseIf numericalArg.Number <> j Then
                    errorMessage = "Subscript argument must be an integer."
                    Return False
                Else
                    ' As in the one-subscript form, the array subscript must be a vector, not a
                    ' full matrix.
                    If arrayArg.ArrayColumnBound > 0 AndAlso arrayArg.ArrayRowBound > 0 Then
                        errorMessage = "Subscript argument to function 'SubArray' must be a vector or a number."
                        Return False
                    End If
                    Dim isColumnVector As Boolean = (arrayArg.ArrayRowBound > 0)
                    Dim length As Integer
                    If isColumnVector Then
                        length = arrayArg.ArrayRowBound
                    Else
                        length = arrayArg.ArrayColumnBound
                    End If
                    Dim subval As GeneralValue(,)
                    ' The result's orientation follows which dimension the vector addresses:
                    ' chosen rows of one column form a column vector, and chosen columns of one
                    ' row form a row vector.
                    If isFirstArgArray Then
                        subval = New GeneralValue(length, 0) {}
                    Else
                        subval = New GeneralValue(0, length) {}
                    End If

                    Dim m As Integer, idx As Integer
                    Dim [enum] As IEnumerator = GeneralValue.GetArrayEnumerator(arrayArg)
                    While [enum].MoveNext
                        Dim gv As GeneralValue = DirectCast([enum].Current, GeneralValue)
                        If gv.Units IsNot Nothing Then
                            errorMessage = "Subscript argument must be unitless."
                            Return False
                        End If
                        idx = CInt(gv.Number)
                        If gv.Number <> idx Then
                            errorMessage = "Subscript argument must be an integer."
                            Return False
                        End If

                        If isFirstArgArray Then
                            ' The scalar's bound is checked inside the loop alongside each index,
                            ' so the first failing element stops the whole call before returnValue
                            ' is touched.
                            If idx < 0 OrElse idx > array.ArrayRowBound OrElse j > array.ArrayColumnBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            subval(m, 0) = array(idx, j).Clone
                        Else
                            If idx < 0 OrElse idx > array.ArrayColumnBound OrElse j > array.ArrayRowBound Then
                                errorMessage = "Subscript argument greater than size of vector."
                                Return False
                            End If
                            ' Here j is the row and idx the column, which is the reverse of the
                            ' branch above.
                            subval(0, m) = array(j, idx).Clone
                        End If
                        m += 1
                    End While
                    returnValue.Array = subval
                End If

            Else
                ' A 1x1 array on either side is reduced to a scalar first, so the mixed or
                ' both-scalar branches handle it.
                If subscript0.ArrayColumnBound = 0 AndAlso subscript0.ArrayRowBound = 0 Then
                    Return SubArray(array, subscript0(0, 0), subscript1, returnValue, errorMessage)
                End If
                If subscript1.ArrayColumnBound = 0 AndAlso subscript1.ArrayRowBound = 0 Then
                    Return SubArray(array, subscript0, subscript1(0, 0), returnValue, errorMessage)
                End If

                If subscript0.ArrayColumnBound > 0 AndAlso subscript0.ArrayRowBound > 0 Then
                    errorMessage = "Subscript argument to function 'SubArray' must be a vector or a number."
                    Return False
                End If
                If subscript1.ArrayColumnBound > 0 AndAlso subscript1.ArrayRowBound > 0 Then
                    errorMessage = "Subscript argument to function 'SubArray' must be a vector or a number."
                    Return False
                End If

                ' Only each vector's length matters here, not its orientation. The result is
                ' always (rows selected) x (columns selected).
                Dim isColumnVector1 As Boolean = (subscript0.ArrayRowBound > 0)
                Dim isColumnVector2 As Boolean = (subscript1.ArrayRowBound > 0)
                Dim length1, length2 As Integer
                If isColumnVector1 Then
                    length1 = subscript0.ArrayRowBound
                Else
                    length1 = subscript0.ArrayColumnBound
                End If
                If isColumnVector2 Then
                    length2 = subscript1.ArrayRowBound
                Else
                    length2 = subscript1.ArrayColumnBound
                End If
                Dim subvalue As GeneralValue(,) = New GeneralValue(length1, length2) {}

                Dim enum0 As IEnumerator = GeneralValue.GetArrayEnumerator(subscript0)
                Dim enum1 As IEnumerator = GeneralValue.GetArrayEnumerator(subscript1)
                ' Both index lists are filled and checked for units and integrality before any
                ' range check is made against the source array.
                Dim subscript0Int(length1), subscript1Int(length2), idx0, idx1 As Integer
                Dim m, n As Integer
                While enum0.MoveNext
                    Dim gv As GeneralValue = DirectCast(enum0.Current, GeneralValue)
                    If gv.Units IsNot Nothing Then
                        errorMessage = "Subscript argument must be unitless."
                        Return False
                    End If
                    idx0 = CInt(gv.Number)
                    If gv.Number <> idx0 Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    subscript0Int(m) = idx0
                    m += 1
                End While
                While enum1.MoveNext
                    Dim gv As GeneralValue = DirectCast(enum1.Current, GeneralValue)
                    If gv.Units IsNot Nothing Then
                        errorMessage = "Subscript argument must be unitless."
                        Return False
                    End If
                    idx1 = CInt(gv.Number)
                    If gv.Number <> idx1 Then
                        errorMessage = "Subscript argument must be an integer."
                        Return False
                    End If
                    subscript1Int(n) = idx1
                    n += 1
                End While

                ' Every pairing of a row index with a column index is taken. Rows {0,2} and
                ' columns {1,3} give a 2x2 array of A(0,1), A(0,3), A(2,1), A(2,3), and duplicate
                ' indices give duplicate rows or columns.
                m = 0
                For Each idx0 In subscript0Int
                    n = 0
                    For Each idx1 In subscript1Int
                        If idx0 < 0 OrElse idx0 > array.ArrayRowBound OrElse idx1 < 0 OrElse idx1 > array.ArrayColumnBound Then
                            errorMessage = "Subscript argument greater than size of vector."
                            Return False
                        End If
                        subvalue(m, n) = array(idx0, idx1).Clone
                        n += 1
                    Next
                    m += 1
                Next

                returnValue.Array = subvalue
            End If

            Return True
        End Function

#End Region

#Region " SubStr "

        Public Shared Function SubStr(ByVal txt As GeneralValue, ByVal index As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' Returns the text from a zero-based start position to the end. The start is rounded
            ' by CInt and must lie in 0..Length-1, so empty text always fails: for "hello", 1
            ' gives "ello", 4 gives "o" and 5 fails.
            If txt.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "First argument must be text."
                Return False
            End If
            If index.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument must be an integer."
                Return False
            End If
            Dim intIndex As Integer = CInt(index.Number)
            If intIndex < 0 Then
                errorMessage = "Second argument must be an integer greater than or equal to zero."
                Return False
            End If
            If intIndex >= txt.Text.Length Then
                errorMessage = "Second argument must be an integer less than the length of the specified text."
                Return False
            End If
            returnValue.Text = txt.Text.Substring(intIndex)
            Return True
        End Function

        Public Shared Function SubStr(ByVal txt As GeneralValue, ByVal index As GeneralValue, ByVal length As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' The three-argument form applies the same start checks, then needs a positive length
            ' whose end does not pass the text. For "hello": (1,3) gives "ell", (1,4) gives
            ' "ello", and (1,5) fails because 6 is greater than 5.
            If txt.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "First argument must be text."
                Return False
            End If
            If index.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument must be an integer."
                Return False
            End If
            Dim intIndex As Integer = CInt(index.Number)
            If intIndex < 0 Then
                errorMessage = "Second argument must be an integer greater than or equal to zero."
                Return False
            End If
            If intIndex >= txt.Text.Length Then
                errorMessage = "Second argument must be an integer less than the length of the specified text."
                Return False
            End If
            If length.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Third argument must be an integer."
                Return False
            End If
            Dim intLength As Integer = CInt(length.Number)
            If intLength <= 0 Then
                errorMessage = "Third argument must be an integer greater than zero."
                Return False
            End If
            ' The check is strictly greater-than, so a substring that ends exactly at the last
            ' character is accepted.
            If (intLength + intIndex) > txt.Text.Length Then
                errorMessage = "Third argument must be an integer such that the start index plus the length is less than the length of the specified text."
                Return False
            End If
            returnValue.Text = txt.Text.Substring(intIndex, intLength)
            Return True
        End Function

#End Region

#Region " Transpose "

        ''' <summary>
        ''' m is not checked to be an array; the result is built only from its bounds and indexer,
        ''' and the function always reports success. Element (i,j) moves to (j,i), so a 2x3 input
        ''' gives a 3x2 result.
        ''' </summary>
        Public Shared Function Transpose(ByVal m As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim array As GeneralValue(,) = New GeneralValue(m.ArrayColumnBound, m.ArrayRowBound) {}
            For i As Integer = 0 To m.ArrayRowBound
                For j As Integer = 0 To m.ArrayColumnBound
                    array(j, i) = m(i, j).Clone
                Next
            Next
            returnValue.Array = array
            Return True
        End Function

#End Region

#Region " UnitVector "

        Shared Function UnitVector(v As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim vb As VectorBase = Nothing
            Dim u As Units = Nothing
            ' ConvertToVector supplies the numeric components in vb and their units in u. Its own
            ' message is kept behind a prefix naming the vector argument.
            If Not GeneralValue.ConvertToVector(v, vb, u, errorMessage) Then
                errorMessage = "Vector argument invalid: " & errorMessage
                Return False
            End If
            Dim mag As Double
            ' The magnitude is the Euclidean norm: {3,4} gives sqrt(9+16) = 5, so the result is
            ' {0.6, 0.8}.
            For j As Integer = 0 To vb.RowBound
                mag += vb(j) ^ 2
            Next
            mag = Math.Sqrt(mag)
            ' The output keeps v's orientation: more than one row gives a column, and anything
            ' else, including a single element, gives a row.
            If v.ArrayRowBound > 0 Then
                Dim array As GeneralValue(,) = New GeneralValue(vb.RowBound, 0) {}
                For j As Integer = 0 To vb.RowBound
                    ' Each component carries the units u from the conversion. A zero vector makes
                    ' mag 0, and each 0/0 is Double.NaN rather than an error.
                    array(j, 0) = GeneralValue.GetNew(vb(j) / mag, u)
                Next
                returnValue.Array = array
            Else
                Dim array As GeneralValue(,) = New GeneralValue(0, vb.RowBound) {}
                For j As Integer = 0 To vb.RowBound
                    array(0, j) = GeneralValue.GetNew(vb(j) / mag, u)
                Next
                returnValue.Array = array
            End If
            Return True
        End Function

#End Region

#End Region

        ''' <summary>
        ''' Stores d and R and, for an angle in radians, returns R*d^3/12*|cos(angle)| +
        ''' R^3*d*sin(angle)^2, ignoring args. With d = 2 and R = 3, angle 0 gives 3*8/12 = 2, and
        ''' angle pi/2 gives about 27*2 = 54 because the cosine term vanishes.
        ''' </summary>
        Private Class PunchStressRoundColDelegate
            Private d As Double
            Private R As Double
            Public Function CalcAtAngle(ByVal angle As Double, ByVal args As Object) As Double
                Return R * d ^ 3 / 12 * Math.Abs(Math.Cos(angle)) + R ^ 3 * d * (Math.Sin(angle)) ^ 2
            End Function
            Public Sub New(ByVal d As Double, ByVal R As Double)
                Me.d = d
                Me.R = R
            End Sub
        End Class

        Public Enum FitTypeEnum
            Polynomial
            Sinusoidal
        End Enum

    End Class

#End Region

    Partial Private Class FunctionsPrimative

        Private Shared FaDict, FvDict As Dictionary(Of SiteClassEnum, Double())

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Element-wise mapping is tried first. Otherwise ProcessArgs turns gvArgs into args,
        ''' param-array methods have args reshaped, and ProcessResult produces returnValue.
        ''' </summary>
        Friend Shared Function Evaluate(fm As FunctionMetadata, gvArgs As List(Of GeneralValue), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim args As Object() = Nothing

            ' A True result means returnValue already holds the mapped array. False covers both
            ' "no mapping needed" and a failed element, and either way evaluation continues with
            ' gvArgs unchanged.
            If TryEvaluateArrayElements(fm, gvArgs, returnValue, errorMessage) Then
                Return True
            End If

            ' A failed argument conversion ends the call with False, and the message comes from
            ' ProcessArgs.
            If Not ProcessArgs(fm, gvArgs, args, errorMessage) Then Return False

            If fm.HasParamArray Then
                ' Adjust the args array to how the invoked method is expecting
                args = Reflection.ProcessParamArrayArgs(fm.MethodInfo, args)
            End If

            ' Invoke the method and process the result
            ProcessResult(fm, gvArgs, args, returnValue)

            ' Once arguments are processed, reaching this point always reports success.
            Return True
        End Function

        ''' <summary>
        ''' Where an array is passed for a scalar parameter, the function is applied to each of its
        ''' elements, paired with the same element of any other argument of the same bounds, and
        ''' the results form an array of those bounds: sqrt({4, 9}) gives {2, 3}. Returns False,
        ''' with returnValue untouched, when no argument calls for this.
        ''' </summary>
        Private Shared Function TryEvaluateArrayElements(fm As FunctionMetadata, gvArgs As List(Of GeneralValue), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim shape As GeneralValue = Nothing
            ' A function without parameters has nothing to map over.
            If fm.ArgCount = 0 Then Return False
            For k As Integer = 0 To gvArgs.Count - 1
                ' Math.Min clamps the position to the last declared parameter, so arguments beyond
                ' ArgCount are matched against the final parameter's type.
                Dim t As Type = fm.MethodTypes(Math.Min(k, fm.ArgCount - 1))
                ' Only an array passed to a scalar parameter triggers mapping, and the first such
                ' argument sets the shape. Arrays bound to array-typed or GeneralValue parameters
                ' are left for the method itself.
                If gvArgs(k).ValueType = ValueTypeEnum.Array AndAlso Not t.IsArray AndAlso t IsNot GetType(GeneralValue) Then
                    shape = gvArgs(k)
                    Exit For
                End If
            Next
            If shape Is Nothing Then Return False

            Dim result(shape.ArrayRowBound, shape.ArrayColumnBound) As GeneralValue
            For i As Integer = 0 To shape.ArrayRowBound
                For j As Integer = 0 To shape.ArrayColumnBound
                    Dim elementArgs As New List(Of GeneralValue)
                    For Each gv As GeneralValue In gvArgs
                        ' Arguments with exactly the shape's bounds contribute their (i,j)
                        ' element, while scalars and arrays of other bounds are passed whole. For
                        ' f(A, B, 5) with A and B both 2x2, element (1,0) is f(A(1,0), B(1,0), 5).
                        If gv.ValueType = ValueTypeEnum.Array AndAlso gv.ArrayRowBound = shape.ArrayRowBound AndAlso gv.ArrayColumnBound = shape.ArrayColumnBound Then
                            elementArgs.Add(gv(i, j), False)
                        Else
                            elementArgs.Add(gv, False)
                        End If
                    Next
                    result(i, j) = New GeneralValue
                    ' Each element goes back through Evaluate, so an argument that is still an
                    ' array is mapped again. The first failing element aborts the whole call with
                    ' that element's errorMessage, before returnValue is assigned.
                    If Not Evaluate(fm, elementArgs, result(i, j), errorMessage) Then Return False
                Next
            Next
            returnValue.Array = result
            Return True
        End Function

    End Class

End Class
End Namespace
