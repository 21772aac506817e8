''' <summary>
''' Sizes are given as RowBound, the length minus one, so New Vector(2) holds three elements indexed
''' 0 to 2. The binary operators take the result length from the left operand.
''' </summary>
Public Class Vector
    Inherits VectorBase

    ''' <summary>
    ''' b must have at least a.RowBound + 1 elements. Any extra elements of b are ignored.
    ''' </summary>
    Public Shared Operator +(ByVal a As Vector, ByVal b As Vector) As Vector
        Dim y As New Vector(a.RowBound)
        Dim i As Integer

        For i = 0 To a.RowBound
            y(i) = a(i) + b(i)
        Next i

        Return y
    End Operator

    Public Shared Operator -(ByVal a As Vector, ByVal b As Vector) As Vector
        Dim y As New Vector(a.RowBound)
        Dim i As Integer

        For i = 0 To a.RowBound
            y(i) = a(i) - b(i)
        Next i

        Return y
    End Operator

    Public Shared Operator -(ByVal a As Vector) As Vector
        Dim y As New Vector(a.RowBound)
        Dim i As Integer

        For i = 0 To a.RowBound
            y(i) = -a(i)
        Next i

        Return y
    End Operator

    Public Shared Operator *(ByVal n As Double, ByVal v As Vector) As Vector
        Dim y As New Vector(v.RowBound)
        Dim i As Integer

        For i = 0 To v.RowBound
            y(i) = v(i) * n
        Next i

        Return y
    End Operator

    Public Shared Operator *(ByVal v As Vector, ByVal n As Double) As Vector
        Dim y As New Vector(v.RowBound)
        Dim i As Integer

        For i = 0 To v.RowBound
            y(i) = v(i) * n
        Next i

        Return y
    End Operator

    ''' <summary>
    ''' The result has m.RowBound + 1 elements. Example: {{1,2},{3,4}} * {5,6} = {17,39}.
    ''' </summary>
    Public Shared Operator *(ByVal m As Matrix, ByVal v As Vector) As Vector
        If m.ColumnBound <> v.RowBound Then Throw New System.ArgumentException("Incompatible dimensions")

        Dim y As New Vector(m.RowBound)
        Dim i, j As Integer

        ' Columns are walked in the outer loop, so each y(i) is summed across passes and must
        ' start at zero.
        For j = 0 To m.ColumnBound
            For i = 0 To m.RowBound
                y(i) += m(i, j) * v(j)
            Next i
        Next j

        Return y
    End Operator

    ''' <summary>
    ''' This is Double division, so n = 0 gives infinities or NaN instead of an exception.
    ''' </summary>
    Public Shared Operator /(ByVal v As Vector, ByVal n As Double) As Vector
        Dim y As New Vector(v.RowBound)
        Dim i As Integer

        For i = 0 To v.RowBound
            y(i) = v(i) / n
        Next i

        Return y
    End Operator

    Public Function Clone() As Vector
        ' The array constructor copies the elements with Array.Copy and does not keep a reference
        ' to lArray.
        Return New Vector(lArray)
    End Function

    'Compute the cross product of vectors:
    Public Shared Function Cross(ByRef retVec As Vector, ByRef errMsg As String, ByVal ParamArray vectors() As Vector) As Boolean
        ' Accepts from one to RowBound vectors, which is the dimension minus one. On failure it
        ' returns False and sets errMsg. Once validation passes, retVec is replaced even if False
        ' is returned later.
        Dim idx, i_row_bit, num_neg_off_diag_idx, idx_num As Integer

        'Verify vectors array exists and, if so, get the number of vectors specified and the bounds of the first vector:
        If vectors Is Nothing Then
            errMsg = "Array of vectors is null"
            Return False
        End If
        'number of vectors specifed less 1...i.e. 1,2,3 vectors specified returns values of 0,1,2 respectively.
        Dim UBound_vectors As Integer = vectors.Length - 1
        If UBound_vectors < 0 Then
            errMsg = "Array of vectors is empty"
            Return False
        End If

        ' The first vector sets the dimension that every other vector must match. With RowBound 2,
        ' one or two vectors are accepted.
        Dim i_bound As Integer = vectors(0).RowBound

        'The vector RowBound must be >=1
        If i_bound = 0 Then
            errMsg = "Vector RowBound must be greater than zero."
            Return False
        ElseIf UBound_vectors >= i_bound Then
            errMsg = "The number of vectors supplied must be less than the vector dimension (= RowBound + 1)."
            Return False
        End If

        'Verify that all the vectors are the same RowBound
        For idx = 0 To UBound_vectors
            If vectors(idx).RowBound <> i_bound Then
                errMsg = "Vector (" & idx.ToString & ") has different RowBound than other vectors."
                Return False
            End If
        Next idx

        'Instantiate the return vector as a zero vector:
        retVec = New Vector(i_bound)

        'Special case where there is only one vector (swap two neighbouring elements and take the arithmetic
        'negative of one of them):
        'e.g., {1,2} ==> {2,-1}; {1,2,3} ==> {2,-1,0}
        'The swap is made at the first non-zero element, or at RowBound - 1 and RowBound if only the last element is non-zero
        If UBound_vectors = 0 Then
            Dim a As Vector = vectors(0)
            'find first left-most non-zero element:
            idx = 0
            ' i_bound >= 1 here, so idx - 1 and idx + 1 stay in range. The scan stops at i_bound,
            ' so a(idx) is always valid.
            Do While idx < i_bound AndAlso a(idx) = 0
                idx += 1
            Loop

            If a(idx) = 0 Then
                errMsg = "Only one vector is specified and it's all zeroes."
                Return False
            ElseIf idx = i_bound Then
                ' Every earlier element is zero, so retVec(idx) ends up 0. Example: {0,0,5} gives
                ' {0,-5,0}.
                retVec(idx - 1) = -a(idx)
                retVec(idx) = a(idx - 1)
            Else
                ' The result is orthogonal to a, since a(idx)*a(idx+1) - a(idx+1)*a(idx) = 0.
                ' Example: {0,3,4} gives {0,4,-3}.
                retVec(idx) = a(idx + 1)
                retVec(idx + 1) = -a(idx)
            End If

        Else
            'Vectors has >1 vectors:
            'Get the cofactors (determinants of square arrays gotten by striking out
            'the appropriate column of the source matrix):
            'Note: Source matrix size = (rows count = UBound_vectors + 1) x (columns count = i_bound + 1)

            'Instantiate the matrix filled for each cofactor
            Dim m As New Matrix(UBound_vectors, UBound_vectors)
            ' idx_arr holds one more entry than there are vectors. With fewer than RowBound
            ' vectors, only the result positions it lists can be non-zero.
            Dim idx_arr As New List(Of Integer)(New Integer() {})

            'create an array of indices (ints) arranged as {0, 1, 2, 3...}
            For idx = 0 To UBound_vectors + 1
                idx_arr.Add(idx)
            Next idx

            'array of indices is just {0,1,2,3.....}
            For i_row_bit = 0 To UBound_vectors + 1
                For idx_num = i_row_bit To UBound_vectors + 1
                    'Find first vector whose value at idx_arr(idx_num) is non-zero
                    idx = 0
                    ' The scan stops at the last vector, which is then tested whatever its value.
                    Do While idx < UBound_vectors AndAlso vectors(idx)(idx_arr(idx_num)) = 0
                        idx += 1
                    Loop
                    'If the vector has a non-zero idx_arr(idx_num) value then move that index up to row i_row_bit
                    If vectors(idx)(idx_arr(idx_num)) <> 0 Then
                        num_neg_off_diag_idx = idx_arr(i_row_bit)
                        idx_arr(i_row_bit) = idx_num
                        idx_arr(idx_num) = num_neg_off_diag_idx
                        'only one bit per row can be moved up so breaking the inner idx_num loop:
                        Exit For
                    End If  'vectors(idx)(idx_arr(idx_num)) <> 0
                Next idx_num
                If idx_arr(i_row_bit) = -1 Then
                    idx_arr(i_row_bit) = i_row_bit
                End If  'idx_arr(i_row_bit) = -1
            Next i_row_bit

            'Now have an array of indices, idx_arr, defining which bits of which vectors to include
            'in each row of the cofactor matrix.
            Dim cofactors As New Vector(i_bound)
            'Toggle the sign of the cofactor on alternating rows (i_row_bit increases) of the cofactor matrix
            Dim sign As Integer = 1
            'Start from the parity of the column permutation in idx_arr
            For idx = 0 To UBound_vectors + 1
                For idx_num = idx + 1 To UBound_vectors + 1
                    If idx_arr(idx) > idx_arr(idx_num) Then sign = -sign
                Next idx_num
            Next idx
            For i_row_bit = 0 To UBound_vectors + 1
                For idx = 0 To UBound_vectors
                    num_neg_off_diag_idx = 0
                    For idx_num = 0 To UBound_vectors + 1
                        'skip over the  bit's value
                        If idx_num <> i_row_bit Then
                            'first and second subscripts are row and column, respectively:
                            m(idx, num_neg_off_diag_idx) = vectors(idx)(idx_arr(idx_num))
                            'Column counter's index
                            num_neg_off_diag_idx += 1
                        End If  'idx_num <> i_row_bit
                    Next idx_num
                Next idx
                ' Each cofactor is the signed determinant left after striking column position
                ' i_row_bit. Example: {1,0,0} and {0,1,0} give {0,0,1}.
                cofactors(i_row_bit) = Matrix.Determinant(m) * sign
                'Toggle next column element's sign
                sign *= -1
            Next i_row_bit

            Dim isZero As Boolean = True
            For idx = 0 To UBound_vectors + 1
                ' The tolerance is absolute, so cofactors of very small input vectors also count
                ' as zero.
                If Math.Abs(cofactors(idx)) > 0.000000000001 Then isZero = False
                ' retVec is filled before the zero test, so it holds the near-zero result even
                ' when False is returned.
                retVec(idx_arr(idx)) = cofactors(idx)
            Next idx
            If isZero Then
                errMsg = "Return vector would have zero magnitude."
                Return False
            End If
        End If

        Return True

    End Function

    Public Sub New(ByVal rowBound As Integer)
        MyBase.New(rowBound)
    End Sub

    Public Sub New(ByVal a() As Double)
        MyBase.New(a.Length - 1)
        Array.Copy(a, lArray, a.Length)
    End Sub

    Public Sub New(ByVal rowBound As Integer, ByVal causesValidation As Boolean)
        MyBase.New(rowBound, causesValidation)
    End Sub

    Public Sub SetValues(ByVal a() As Double)
        'This includes resizing the vector lArray to a's length.
        ' The snapshot is taken before any resize and the copy, and Cancel restores it. vec
        ' is declared As Object, so Cancel and oldvalue are resolved late-bound at run time.
        Dim vec As Object = New ValidatingEventArgs(lArray.Clone, a)
        If a.Length <> lArray.Length Then ReDim lArray(a.Length - 1)

        Array.Copy(a, lArray, a.Length)
        ' Validating is raised with the new values already in lArray.
        OnValidating(vec)
        If vec.Cancel Then
            If lArray.Length <> vec.oldvalue.Length Then ReDim lArray(vec.oldvalue.Length - 1)
            Array.Copy(vec.oldvalue, lArray, vec.oldvalue.Length)
            OnNotValidated(vec)
        Else
            OnValidated(vec)
        End If
    End Sub

    Public Shared Function ConvertFrom(ByVal xy() As Double) As Vector
        Dim x As New Vector(xy.Length - 1)
        Dim i As Integer

        For i = 0 To xy.Length - 1
            x(i) = xy(i)
        Next i

        Return x
    End Function

    'Expand a vector by inserting zero elements at the listed indices (indexes) of the returned vector.
    'The indexes must be in ascending order.
    'Example usage:
    '   Original vector values = {3, 7, 4, 2}, Indexes = {1, 4}
    '   The returned vector values = {3, 0, 7, 4, 0, 2}
    Public Shared Function Expand(ByVal v As Vector, ByVal Indexes() As Integer) As Vector
        Dim idx, idxOld As Integer

        ' The result length is v's length plus the number of indexes. Four elements with two
        ' indexes give RowBound 5.
        Dim ret_v As New Vector(v.RowBound + UBound(Indexes) + 1)

        idxOld = 0
        For idx = 0 To ret_v.RowBound
            ' Indexes must be strictly ascending, without duplicates, and each no greater than
            ' ret_v.RowBound. An entry that never matches leaves idxOld short, and v(idx - idxOld)
            ' then reads past v's end.
            If idxOld <= UBound(Indexes) AndAlso idx = Indexes(idxOld) Then
                'index = to index corresponding to an inserted element position
                idxOld += 1
                'v vector corresponding index is then idx - idxOld which is always
                'less than the current v index idx by the number of inserted elements
                'i.e. idxOld before being incremented.
            Else
                ret_v(idx) = v(idx - idxOld)
            End If
        Next idx

        Return ret_v

    End Function

    Public Shared Function Interpolate(ByVal v0 As Vector, ByVal v1 As Vector, ByVal factor As Double) As Vector
        If v0.RowBound <> v1.RowBound Then Throw New System.ArgumentException("Row bounds must be equal")
        Dim v As New Vector(v0.RowBound)
        Dim i As Integer

        For i = 0 To v0.RowBound
            ' factor 0 gives v0 and 1 gives v1, while other values extrapolate. Example: {0,10}
            ' and {4,20} at 0.25 give {1,12.5}.
            v(i) = ((v1(i) - v0(i)) * factor) + v0(i)
        Next i

        Return v

    End Function

    ''' <summary>
    ''' v needs at least one element. Ties keep the first index because the comparison is strict.
    ''' NaN at v(0) is returned as is, and NaN elsewhere is never picked.
    ''' </summary>
    Public Shared Function Max(ByVal v As VectorBase, Optional ByRef i_max As Integer = 0) As Double
        Dim current As Double = v(0)
        Dim idx As Integer
        i_max = 0
        For idx = 1 To v.RowBound
            If v(idx) > current Then
                current = v(idx)
                i_max = idx
            End If
        Next idx
        Return current
    End Function

    ''' <summary>
    ''' Returns the magnitude, not the signed value. Example: {-5,3} gives 5 at index 0.
    ''' </summary>
    Public Shared Function MaxAbs(ByVal v As VectorBase, Optional ByRef i_max As Integer = 0) As Double
        Dim current As Double = Math.Abs(v(0))
        Dim trial As Double
        Dim idx As Integer
        i_max = 0
        For idx = 1 To v.RowBound
            trial = Math.Abs(v(idx))
            If trial > current Then
                current = trial
                i_max = idx
            End If
        Next idx
        Return current
    End Function

    Public Shared Function Min(ByVal v As VectorBase, Optional ByRef i_min As Integer = 0) As Double
        Dim current As Double = v(0)
        Dim idx As Integer
        i_min = 0
        For idx = 1 To v.RowBound
            If v(idx) < current Then
                current = v(idx)
                i_min = idx
            End If
        Next idx
        Return current
    End Function

    ''' <summary>
    ''' i_max receives the index of the smallest magnitude.
    ''' </summary>
    Public Shared Function MinAbs(ByVal v As VectorBase, Optional ByRef i_max As Integer = 0) As Double
        Dim current As Double = Math.Abs(v(0))
        Dim trial As Double
        Dim idx As Integer
        i_max = 0
        For idx = 1 To v.RowBound
            trial = Math.Abs(v(idx))
            If trial < current Then
                current = trial
                i_max = idx
            End If
        Next idx
        Return current
    End Function

    ''' <summary>
    ''' Caption becomes the first line of the text, not the box title. MsgBox blocks until it is
    ''' dismissed. With "e2", 1234.5 shows as 1.23e+003.
    ''' </summary>
    Public Shared Function PrintToMsgBox(ByVal v As VectorBase, Optional ByVal FormatString As String = "e2", Optional ByVal Caption As String = "") As String
        Dim idx As Integer

        Dim message As String = CStr(Caption) & vbCrLf

        For idx = 0 To v.RowBound
            message = message & v(idx).ToString(FormatString) & vbCrLf
        Next

        MsgBox(message)

        Return message
    End Function

    'vectors in a 2-element array (only)
    Public Shared Function SubVector(ByVal v As Vector, ByVal omitIndices() As Integer) As Vector()
        ' y(0) gets the kept elements and y(1) the omitted ones, both in order. Example: {3,7,4,2}
        ' omitting {1,3} gives {3,4} and {7,2}.
        Dim inc, j, i As Integer
        ' idx(0) and idx(1) are write cursors for y(0) and y(1), and idx(2) is the position in
        ' omitIndices.
        Dim idx(2) As Integer
        Dim y(1) As Vector
        inc = UBound(omitIndices) + 1
        y(0) = New Vector(v.RowBound - inc)
        y(1) = New Vector(inc - 1)
        For i = 0 To v.RowBound
            ' omitIndices must be strictly ascending and lie within 0 to v.RowBound.
            If idx(2) <= UBound(omitIndices) AndAlso i = omitIndices(idx(2)) Then
                idx(2) += 1
                j = 1
            Else
                'IF NOT AN OMITTED INDEX, THEN INSERT INTO THE FIRST VECTOR
                j = 0
            End If
            y(j)(idx(j)) = v(i)
            'INCREMENT ARRAY INDEX
            idx(j) += 1
        Next i
        Return y
    End Function

    Public Shared Function Sum(ByVal v As Vector) As Double
        Dim idx As Integer
        For idx = 0 To v.RowBound
            ' Sum is the function's implicit return variable. It starts at 0 and is returned
            ' without a Return statement.
            Sum += v(idx)
        Next idx
    End Function

    Public Shared Function UnitVector(ByVal v As Vector) As Vector
        Dim vc As New Vector(v.RowBound)
        Dim m As Double = VectorBase.Magnitude(v)

        ' A zero magnitude returns the zero vector instead of dividing by zero.
        If m > 0 Then
            Dim i As Integer
            For i = 0 To v.RowBound
                vc(i) = v(i) / m
            Next i
        End If

        Return vc
    End Function

End Class
