' Implements a dense matrix of doubles, sized by zero-based upper bounds rather than counts, with
' arithmetic and tolerance-based equality operators, closed-form or elimination-based inversion, a
' determinant, shifted-inverse-iteration eigen search, block extraction and text or file output.
' Most operations build a new Matrix and fill it through the default indexer; Clear,
' SetDimensions, SetValues and Determinant change the matrix they are given instead. The nested
' helper classes copy references to the private lArray arrays into their own fields and process
' row or column ranges, serially when the row bound is under 10 and otherwise through a
' ThreadPool. EigenValues depends on MatrixMultiThreadInvert to invert each shifted matrix into
' one reused buffer.
Imports System.Threading

Public Class Matrix
    Implements ICloneable
    ''' <summary>
    ''' Sole storage for the entries; indices run 0..RowBound and 0..ColumnBound. Nested helper
    ''' classes read and write this array directly, so their changes show up in the Matrix itself.
    ''' </summary>
    Private lArray(,) As Double

    ''' <summary>
    ''' Per-instance tolerance read by the = and &lt;&gt; operators and used as the smallest
    ''' accepted pivot in the elimination branch of Inverse and in MatrixMultiThreadInvert.
    ''' </summary>
    Private lEPS As Double = 10 ^ -16


    ''' <summary>
    ''' Index of the last row, so the row count is RowBound + 1; a 3x4 matrix reports 2 here and 3
    ''' for ColumnBound.
    ''' </summary>
    Public ReadOnly Property RowBound As Integer
        Get
            Return lArray.GetUpperBound(0)
        End Get
    End Property

    Public ReadOnly Property ColumnBound As Integer
        Get
            Return lArray.GetUpperBound(1)
        End Get
    End Property

    Public Property EPS As Double
        Get
            Return lEPS
        End Get
        Set(ByVal value As Double)
            lEPS = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer, so m(i, j) reads or writes an entry; there is no check beyond the array's
    ''' own IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Item(i As Integer, j As Integer) As Double
        Get
            Return lArray(i, j)
        End Get
        Set(ByVal value As Double)
            lArray(i, j) = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a matrix with the same bounds and copies every entry; the copy keeps the default
    ''' lEPS, not this instance's EPS.
    ''' </summary>
    Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
        Dim m As New Matrix(RowBound, ColumnBound)
        For i As Integer = 0 To RowBound
            For j As Integer = 0 To ColumnBound
                m.lArray(i, j) = lArray(i, j)
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' Arguments are upper bounds, so New Matrix(2, 3) makes 3 rows by 4 columns, all zero.
    ''' </summary>
    Public Sub New(ByVal RowBound As Integer, ByVal ColumnBound As Integer)
        ReDim lArray(RowBound, ColumnBound)
    End Sub

    ''' <summary>
    ''' ReDim without Preserve throws away the old contents, leaving every entry zero at the new
    ''' bounds.
    ''' </summary>
    Public Sub SetDimensions(rowBound As Integer, columnBound As Integer)
        ReDim lArray(rowBound, columnBound)
    End Sub

    ''' <summary>
    ''' Takes its bounds from the source array and then copies it entry by entry, so the matrix does
    ''' not share storage with the array it was given.
    ''' </summary>
    Public Sub SetValues(a(,) As Double)
        ReDim lArray(UBound(a, 1), UBound(a, 2))

        For i As Integer = 0 To RowBound
            For j As Integer = 0 To ColumnBound
                lArray(i, j) = a(i, j)
            Next
        Next

    End Sub

    Public Overrides Function ToString() As String
        ' Passes an empty format, which the overload below replaces with the default scientific
        ' format.
        Return ToString("")
    End Function

    Public Overloads Function ToString(format As String) As String
        ' Limit is on the product of the bounds: 100x100 gives 99*99 = 9801, which is allowed,
        ' while 101x101 gives 10000 and throws. A single-row matrix has RowBound 0, so it passes
        ' at any width.
        If RowBound * ColumnBound > 99 * 99 Then
            Throw New Exception("Matrix is too large; use 'WriteToFile' method instead.")
        End If

        If format = "" Then
            ' Default prints a sign, four decimals and a two-digit signed exponent; each entry is
            ' padded to 16 characters and each row ends with a line feed after a leading one.
            format = "+0.0000e+00;-0.0000e+00"
        End If

        Dim i, j As Integer
        Dim s As String = ""

        s &= vbLf
        For i = 0 To RowBound
            For j = 0 To ColumnBound
                s &= lArray(i, j).ToString(format).PadRight(16)
            Next
            s &= vbLf
        Next

        Return s
    End Function


    Public Shared Operator =(a As Matrix, b As Matrix) As Boolean
        ' Uses the smaller of the two tolerances, so comparing EPS 1e-16 with EPS 1e-6 tests every
        ' entry difference against 1e-16.
        Dim EPS As Double = a.lEPS
        If b.EPS < EPS Then EPS = b.EPS

        'First check that dimensions are the same:
        If a.RowBound <> b.RowBound OrElse a.ColumnBound <> b.ColumnBound Then Return False

        For i As Integer = 0 To a.RowBound
            For j As Integer = 0 To a.ColumnBound
                If Math.Abs(a(i, j) - b(i, j)) > EPS Then Return False
            Next
        Next

        Return True
    End Operator

    ''' <summary>
    ''' Mirrors = with inverted results; VB requires both operators, so any change to one has to be
    ''' made to the other.
    ''' </summary>
    Public Shared Operator <>(a As Matrix, b As Matrix) As Boolean
        Dim EPS As Double = a.lEPS
        If b.EPS < EPS Then EPS = b.EPS

        'First check that dimensions are the same:
        If a.RowBound <> b.RowBound OrElse a.ColumnBound <> b.ColumnBound Then Return True

        For i As Integer = 0 To a.RowBound
            For j As Integer = 0 To a.ColumnBound
                If Math.Abs(a(i, j) - b(i, j)) > EPS Then Return True
            Next
        Next

        Return False
    End Operator

    Public Shared Operator +(x As Matrix, y As Matrix) As Matrix
        ' Both bounds must match; the result is a new matrix and neither operand is changed.
        If x.RowBound <> y.RowBound OrElse x.ColumnBound <> y.ColumnBound Then
            Throw New ArgumentException("Matrix.+: Incompatible dimensions")
        Else
            Dim m As New Matrix(x.RowBound, x.ColumnBound)
            For i As Integer = 0 To x.RowBound
                For j As Integer = 0 To x.ColumnBound
                    m(i, j) = x(i, j) + y(i, j)
                Next
            Next
            Return m
        End If
    End Operator

    ''' <summary>
    ''' Unary minus returns a new matrix with every entry negated.
    ''' </summary>
    Public Shared Operator -(x As Matrix) As Matrix
        Dim m As New Matrix(x.RowBound, x.ColumnBound)
        For i As Integer = 0 To x.RowBound
            For j As Integer = 0 To x.ColumnBound
                m(i, j) = -x(i, j)
            Next
        Next
        Return m
    End Operator

    Public Shared Operator -(x As Matrix, y As Matrix) As Matrix
        If x.RowBound <> y.RowBound OrElse x.ColumnBound <> y.ColumnBound Then
            Throw New ArgumentException("Matrix.-: Incompatible dimensions")
        Else
            Dim m As New Matrix(x.RowBound, x.ColumnBound)
            For i As Integer = 0 To x.RowBound
                For j As Integer = 0 To x.ColumnBound
                    m(i, j) = x(i, j) - y(i, j)
                Next
            Next
            Return m
        End If
    End Operator

    ''' <summary>
    ''' Only the scalar-on-the-left form is declared here, so a scaled matrix has to be written as x
    ''' * m.
    ''' </summary>
    Public Shared Operator *(x As Double, y As Matrix) As Matrix
        Dim i, j As Integer
        Dim m = New Matrix(y.RowBound, y.ColumnBound)
        For i = 0 To m.RowBound
            For j = 0 To m.ColumnBound
                m(i, j) = x * y(i, j)
            Next
        Next
        Return m
    End Operator

    Public Shared Operator *(x As Matrix, y As Matrix) As Matrix
        ' Inner dimensions must agree: x of 2x3 (bounds 1,2) times y of 3x4 (bounds 2,3) gives
        ' bounds 1,3, i.e. 2x4.
        If x.ColumnBound <> y.RowBound Then
            Throw New ArgumentException("Matrix.*: Incompatible dimensions")
        Else
            Dim i, j, k As Integer
            Dim m = New Matrix(x.RowBound, y.ColumnBound)
            For i = 0 To m.RowBound
                For j = 0 To m.ColumnBound
                    For k = 0 To y.RowBound
                        ' Accumulates with += because a new matrix starts at zero.
                        m(i, j) += x(i, k) * y(k, j)
                    Next
                Next
            Next
            Return m
        End If
    End Operator

    Public Shared Operator /(x As Matrix, y As Matrix) As Matrix
        ' Multiplies by the inverse of y, so the Inverse wrapper throws if y is not square or is
        ' judged singular.
        Return x * Inverse(y)
    End Operator

    ''' <summary>
    ''' Starts from the identity and multiplies |y| times: y = 0 returns the identity, and x ^ -2 is
    ''' the inverse of x*x. With y of 2 or more, the second product needs x to be square, or *
    ''' throws.
    ''' </summary>
    Public Shared Operator ^(x As Matrix, y As Integer) As Matrix
        Dim res As Matrix
        Dim i, c As Integer
        c = Math.Abs(y)
        res = Identity(x.RowBound)
        For i = 1 To c
            res *= x
        Next
        If y < 0 Then
            res = Inverse(res)
        End If
        Return res
    End Operator

    ''' <summary>
    ''' Copies over the source's bounds only; destination must be at least as large, and any extra
    ''' entries are left as they were.
    ''' </summary>
    Public Shared Sub Assign(source As Matrix, destination As Matrix)
        For i As Integer = 0 To source.RowBound
            For j As Integer = 0 To source.ColumnBound
                destination(i, j) = source(i, j)
            Next
        Next
    End Sub

    Public Shared Sub Clear(m As Matrix)
        ' Replaces lArray with a new zeroed array of the same bounds, so any code still holding
        ' the old array reference no longer sees this matrix.
        ReDim m.lArray(m.RowBound, m.ColumnBound)
    End Sub

    Public Shared Function ConvertFrom(a(,) As Double) As Matrix
        ' Copies the entries, so the result does not share storage with a.
        Dim m As New Matrix(a.GetUpperBound(0), a.GetUpperBound(1))
        For i As Integer = 0 To m.RowBound
            For j As Integer = 0 To m.ColumnBound
                m.lArray(i, j) = a(i, j)
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' Fills row by row: ConvertFrom(1, 1, 1, 2, 3, 4) gives rows [1, 2] and [3, 4]. Fewer than
    ''' (rowBound + 1) * (columnBound + 1) values raises IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function ConvertFrom(ByVal rowBound As Integer, ByVal columnBound As Integer, ByVal ParamArray x() As Double) As Matrix
        Dim a As New Matrix(rowBound, columnBound)
        SetValues(a, rowBound, columnBound, x)
        Return a
    End Function

    Public Shared Function ConvertFrom(ParamArray columnVectors() As Vector) As Matrix
        ' Row bound comes from the first vector and there is one column per vector, so the vectors
        ' are expected to share that length.
        Dim m As New Matrix(columnVectors(0).RowBound, columnVectors.Length - 1)
        SetValues(m, columnVectors)
        Return m
    End Function

    Public Shared Sub ConverToIdentity(ByVal m As Matrix)
        ' Zeroes the matrix before the squareness check, so a non-square argument is left all
        ' zeros when the exception is thrown.
        ReDim m.lArray(m.RowBound, m.ColumnBound)

        If m.ColumnBound <> m.RowBound Then Throw New Exception("Cannot create identity: matrix not square.")
        For i As Integer = 0 To m.ColumnBound
            m(i, i) = 1
        Next

    End Sub

    ''' <summary>
    ''' Works in place on m, so the argument's entries are overwritten; pass a Clone to keep them.
    ''' It handles columns from last to first, and only rows 0..j take part at column j.
    ''' </summary>
    Public Shared Function Determinant(ByVal m As Matrix) As Double
        If m.RowBound <> m.ColumnBound Then
            Throw New ArgumentException("Matrix.Determinant: Matrix not square")
        Else
            Dim i, j, p, n As Integer
            Dim x As Double
            Dim det As Double = 1

            n = m.RowBound
            For j = n To 0 Step -1

                'Find column pivot:
                p = j
                ' A zero diagonal entry flips the sign of det and starts an upward search for a
                ' nonzero entry in column j.
                If m(p, j) = 0 Then
                    det *= -1
                    Do While (m(p, j) = 0) And (p > 0)
                        p -= 1
                    Loop
                End If
                ' No nonzero entry at or above the diagonal in this column means the result is
                ' reported as zero.
                If (p = 0) AndAlso (m(p, j) = 0) Then Return 0

                'Copy columns:
                For i = 0 To n
                    ' The loop runs over the column index i, so rows j and p are swapped across
                    ' all columns.
                    x = m(j, i)
                    m(j, i) = m(p, i)
                    m(p, i) = x
                Next

                'Clear column j except i = j:
                p = j
                ' Row j is handled first, when p = j, so it is already scaled to 1 at column j
                ' before it is subtracted from the rows above it.
                Do While p >= 0
                    If m(p, j) <> 0 Then
                        det *= m(p, j)
                        ' i runs up to j, so m(p, j) is still the original divisor for every
                        ' earlier column and is turned into 1 only on the last step.
                        For i = 0 To j
                            m(p, i) /= m(p, j)
                            If p < j Then
                                m(p, i) -= m(j, i)
                            End If
                        Next
                    End If
                    p -= 1
                Loop
            Next

            Return det

        End If

    End Function

    ''' <summary>Determines eigenvalues and vectors of matrix.</summary>
    ''' <param name="A"> Must be symmetric, square matrix.</param>
    ''' <param name="retEigenValues">Array containing eigenvalues.</param>
    ''' <param name="retEigenVectors">Array containing corresponding eigenvectors.</param>
    ''' <param name="errorMsg">Report if faied.</param>
    Public Shared Function EigenValues(ByVal A As Matrix, ByRef retEigenValues() As Double, ByRef retEigenVectors() As Vector, ByRef errorMsg As String) As Boolean
        ' Square check comes first; the loops below index A only through A.RowBound.
        If A.RowBound <> A.ColumnBound Then
            errorMsg = "Matrix not square."
            Return False
        End If

        Dim evalues As New List(Of Double)(New Double() {})
        Dim evectors As New List(Of Vector)(New Vector() {})
        Dim vTv As New List(Of Vector)(New Vector() {})

        ' Local tolerance for every convergence and duplicate test here, separate from A.EPS.
        Dim EPS As Double = 10 ^ -12

        Dim maxEigenIterations As Integer = 100

        Dim v, h As Vector
        v = Nothing

        ' Output buffer for each shifted inverse, created once because
        ' MatrixMultiThreadInvert.Invert throws when given Nothing for it.
        Dim E As New Matrix(A.RowBound, A.RowBound)
        Dim errMsg0 As String = ""
        Dim Id As Matrix = Identity(A.RowBound)

        ' All-ones start vector for the power iteration that finds the largest eigenvalue.
        Dim u As Vector = New Vector(A.RowBound)
        Dim i As Integer
        For i = 0 To A.RowBound
            u(i) = 1
        Next

        Dim numIt As Integer = 0

        'find the largest eigenvalue to start:
        Dim converged As Boolean = False
        Dim lambdaPrevious, Lambda As Double
        ' Power iteration: h = A·u is normalised and the Rayleigh quotient v·A·v is compared with
        ' the previous estimate. Lambda starts at 0, so the first pass converges only if the first
        ' estimate is within EPS of zero.
        Do While (Not converged) AndAlso (numIt < maxEigenIterations)
            h = A * u
            v = Vector.UnitVector(h)
            lambdaPrevious = Mult_vAv(v, A)
            numIt += 1
            converged = Math.Abs(Lambda - lambdaPrevious) < EPS
            If Not converged Then
                u = v
                Lambda = lambdaPrevious
            End If
        Loop
        ' Tests again with 100 times the tolerance, so a run cut off at the iteration cap while
        ' still close enough is accepted.
        converged = Math.Abs(Lambda - lambdaPrevious) < 100 * EPS
        If Not converged Then
            errorMsg = "Eigenvalue/vector algorithm failed to coverge on largest eigenvalue."
            Return False
        End If

        ' Stores a clone so that later updates to v do not change the stored eigenvector; A·v is
        ' kept alongside it for Vector.Cross.
        evectors.Add(v.Clone(), False)
        vTv.Add(A * v, False)
        evalues.Add(lambdaPrevious, False)

        Dim minDomain, maxDomain, delta As Double
        ' Shifts are scanned across [-|λmax|, |λmax|]; with a 3x3 matrix and λmax = 6, delta = 12
        ' / 3 = 4 and the shifts tried are -6, -2 and 2.
        maxDomain = Math.Abs(lambdaPrevious)
        minDomain = -maxDomain

        delta = (maxDomain - minDomain) / (A.RowBound + 1)
        Dim eigen As Double = minDomain


        Dim rnd As New Random
        Dim tries As Integer = 0

        Dim useNewStartingVector As Boolean = False
        Dim breakNow As Boolean = False

        ' Outer loop allows up to 11 passes (tries 0..10), each one halving the shift step when
        ' the previous scan did not find all eigenpairs.
        Do While (Not breakNow) AndAlso (tries <= 10)
            Do While Not breakNow AndAlso eigen < maxDomain
                numIt = 0

                converged = False

                ' After a new eigenpair is found, the next shift first tries the current u, unless
                ' Vector.Cross reports failure on it together with the stored A·v products.
                If Not useNewStartingVector Then 'try last eigenvector.
                    Dim errMsg As String = ""
                    If Not Vector.Cross(u, errMsg, vTv.ToArray) Then
                        useNewStartingVector = True
                    End If
                End If

                If useNewStartingVector Then
                    ' Random starting vectors begin the iteration at the scan's current shift; a
                    ' reused u begins at its own Rayleigh quotient.
                    lambdaPrevious = eigen
                    For i = 0 To A.RowBound
                        u(i) = rnd.NextDouble()
                    Next
                Else
                    lambdaPrevious = Mult_vAv(u, A)
                End If
                ' Set to True by default, so the following shift starts from a random vector
                ' unless a new eigenpair clears it below.
                useNewStartingVector = True

                Do While (Not converged) AndAlso (numIt < maxEigenIterations)
                    ' Builds a fresh A - λI each step, so passing preserveM = False and letting
                    ' Invert overwrite M does no harm.
                    Dim M As Matrix = A - lambdaPrevious * Id
                    Dim mInfo As MatrixInfo = MatrixMultiThreadInvert.Invert(M, E, False)
                    ' When the shifted matrix is reported singular, the step falls back to a plain
                    ' power step with A.
                    If (mInfo.IsSingular) Then
                        h = A * u
                    Else
                        h = E * u
                    End If
                    v = Vector.UnitVector(h)
                    ' Each step's Rayleigh quotient becomes the next shift, so the shift follows
                    ' the current estimate instead of staying fixed.
                    Lambda = Mult_vAv(v, A)

                    numIt += 1
                    converged = Math.Abs(lambdaPrevious - Lambda) < EPS
                    If Not converged Then
                        u = v
                        lambdaPrevious = Lambda
                    End If
                Loop
                If converged Then
                    Dim alreadyConverged As Boolean = False
                    For Each w As Vector In evectors
                        ' |v·w| close to 1 means the same direction up to sign, so a vector
                        ' already found is not added again.
                        If Math.Abs(1 - Math.Abs(Vector.Dot(w, v))) < EPS Then
                            alreadyConverged = True
                            Exit For
                        End If
                    Next
                    If Not alreadyConverged Then
                        useNewStartingVector = False
                        evalues.Add(Lambda, False)
                        evectors.Add(v.Clone(), False)
                        vTv.Add(A * v, False)
                        ' Stops once RowBound + 1 eigenvalues, one per dimension, have been
                        ' collected.
                        If evalues.Count > A.RowBound Then breakNow = True
                    End If
                End If

                eigen += delta
            Loop

            If Not breakNow Then
                ' Halving delta and starting again at minDomain + delta puts the new shifts
                ' between those already tried.
                delta *= 0.5
                eigen = minDomain + delta
                tries += 1
            End If

        Loop

        ' Is given evectors together with the values; the arrays returned below come from these
        ' two lists after this call.
        evalues.SortStacked(evectors)

        retEigenValues = evalues.ToArray
        retEigenVectors = evectors.ToArray

        ' Returns True even when the shift passes run out early, so the arrays can hold fewer than
        ' RowBound + 1 entries.
        Return True
    End Function



    ''' <summary>
    ''' Dot product of row j of A with v.
    ''' </summary>
    Private Shared Function Mult_AvFirst(A As Matrix, v As Vector, j As Integer) As Double
        Dim x As Double
        For i As Integer = 0 To v.RowBound
            x += A(j, i) * v(i)
        Next
        Return x
    End Function

    ''' <summary>
    ''' Computes v·(A·v); for a unit vector v this is the Rayleigh quotient, e.g. A = diag(2, 3) and
    ''' v = (1, 0) give 2.
    ''' </summary>
    Private Shared Function Mult_vAv(v As Vector, A As Matrix) As Double
        Dim x As Double
        Dim h As Vector = A * v
        For i As Integer = 0 To v.RowBound
            x += v(i) * h(i)
        Next
        Return x
    End Function

    ''' <summary>
    ''' Inserts zero rows and columns at the listed positions, which are result coordinates and must
    ''' be ascending. With m = [[1, 2], [3, 4]] and indices {1}, the result is [[1, 0, 2], [0, 0,
    ''' 0], [3, 0, 4]].
    ''' </summary>
    Public Shared Function Expand(m As Matrix, indices() As Integer) As Matrix
        Dim i, j, k, indexCount As Integer
        indexCount = 0
        Dim a(m.RowBound + indices.Length, m.ColumnBound + indices.Length) As Double
        For i = 0 To a.GetUpperBound(0)
            ' indexCount counts inserted rows so far, and subtracting it from i maps a result row
            ' back to a source row; k does the same for columns.
            If indexCount <= indices.Length - 1 AndAlso i = indices(indexCount) Then
                indexCount += 1
            Else
                k = 0
                For j = 0 To a.GetUpperBound(1)
                    If k <= indices.Length - 1 AndAlso j = indices(k) Then
                        k += 1
                    Else
                        a(i, j) = m(i - indexCount, j - k)
                    End If
                Next
            End If

        Next
        Return ConvertFrom(a)
    End Function

    ''' <summary>
    ''' n is an upper bound, so Identity(2) is 3x3.
    ''' </summary>
    Public Shared Function Identity(ByVal n As Integer) As Matrix
        Dim m As New Matrix(n, n)
        For i = 0 To n
            m(i, i) = 1
        Next
        Return m
    End Function

    ''' <summary>
    ''' Throwing wrapper around the Boolean overload, turning its error message into an exception.
    ''' </summary>
    Public Shared Function Inverse(ByVal m As Matrix) As Matrix
        Dim ret As Matrix = Nothing
        Dim errorMsg As String = ""
        If Inverse(m, ret, errorMsg) Then
            Return ret
        Else
            Throw New Exception(errorMsg)
        End If
    End Function

    ''' <summary>
    ''' Bounds 0, 1 and 2 (1x1, 2x2, 3x3) use closed forms, the reciprocal or the adjugate divided
    ''' by the determinant, and reject only an exactly zero determinant. Larger matrices use
    ''' elimination without row exchanges.
    ''' </summary>
    Public Shared Function Inverse(ByVal m As Matrix, ByRef retMatrix As Matrix, ByRef errorMsg As String) As Boolean
        Dim i, j, k, n As Integer
        Dim x, y As Double

        If m.RowBound <> m.ColumnBound Then
            errorMsg = "Matrix not square."
            Return False
        End If

        Select Case m.RowBound
            Case 0
                retMatrix = New Matrix(0, 0)
                If m(0, 0) = 0 Then
                    errorMsg = "Singlular matrix."
                    Return False
                End If
                retMatrix(0, 0) = 1 / m(0, 0)
            Case 1
                y = m(0, 0) * m(1, 1) - m(0, 1) * m(1, 0)
                If y = 0 Then
                    errorMsg = "Singlular matrix."
                    Return False
                End If
                y = 1 / y
                retMatrix = New Matrix(1, 1)
                retMatrix(0, 0) = m(1, 1) * y
                retMatrix(0, 1) = -m(0, 1) * y
                retMatrix(1, 0) = -m(1, 0) * y
                retMatrix(1, 1) = m(0, 0) * y
            Case 2
                ' Cofactor expansion of the 3x3 determinant.
                y = (m(0, 0) * m(1, 1) * m(2, 2) - m(0, 0) * m(1, 2) * m(2, 1) - m(1, 0) * m(0, 1) * m(2, 2) + m(1, 0) * m(0, 2) * m(2, 1) + m(2, 0) * m(0, 1) * m(1, 2) - m(2, 0) * m(0, 2) * m(1, 1))
                If y = 0 Then
                    errorMsg = "Singlular matrix."
                    Return False
                End If
                y = 1 / y
                retMatrix = New Matrix(2, 2)
                retMatrix.lArray(0, 0) = (m(1, 1) * m(2, 2) - m(1, 2) * m(2, 1)) * y
                retMatrix.lArray(1, 0) = (-m(1, 0) * m(2, 2) + m(1, 2) * m(2, 0)) * y
                retMatrix.lArray(2, 0) = (m(1, 0) * m(2, 1) - m(1, 1) * m(2, 0)) * y
                retMatrix.lArray(0, 1) = (-m(0, 1) * m(2, 2) + m(0, 2) * m(2, 1)) * y
                retMatrix.lArray(1, 1) = (m(0, 0) * m(2, 2) - m(0, 2) * m(2, 0)) * y
                retMatrix.lArray(2, 1) = (-m(0, 0) * m(2, 1) + m(0, 1) * m(2, 0)) * y
                retMatrix.lArray(0, 2) = (m(0, 1) * m(1, 2) - m(0, 2) * m(1, 1)) * y
                retMatrix.lArray(1, 2) = (-m(0, 0) * m(1, 2) + m(0, 2) * m(1, 0)) * y
                retMatrix.lArray(2, 2) = (m(0, 0) * m(1, 1) - m(0, 1) * m(1, 0)) * y
            Case Else
                n = m.RowBound
                ' Copying the array keeps m unchanged; the elimination works on this copy and
                ' applies the same row operations to retMatrix.
                Dim a(,) As Double = m.lArray.Clone

                retMatrix = Identity(m.RowBound)

                'Create upper triang matrix:
                For i = n To 0 Step -1
                    y = a(i, i)
                    ' Pivot test uses m.EPS (1e-16 by default), unlike the exact-zero test in the
                    ' closed forms.
                    If Math.Abs(y) < m.EPS Then
                        errorMsg = "Singlular matrix."
                        Return False
                    End If
                    For j = 0 To n
                        a(i, j) /= y
                        retMatrix(i, j) /= y
                    Next
                    For k = i - 1 To 0 Step -1
                        x = a(k, i)
                        If x <> 0 Then
                            For j = 0 To n
                                a(k, j) -= a(i, j) * x
                                retMatrix(k, j) -= retMatrix(i, j) * x
                            Next
                        End If
                    Next
                Next

                'Reduce to identity matrix:
                For i = 0 To n - 1
                    ' Only retMatrix is updated here, because subtracting an earlier row i' < i
                    ' never changes column i of the triangular a, so a(j, i) is still the right
                    ' multiplier.
                    For j = i + 1 To n
                        y = a(j, i)
                        If y <> 0 Then
                            For k = 0 To n
                                retMatrix(j, k) -= retMatrix(i, k) * y
                            Next
                        End If
                    Next
                Next

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Returns the Double form of a Boolean: CDbl(True) in VB is -1, so the result is -1 when the
    ''' relative asymmetry is under 1e-6 and 0 otherwise.
    ''' </summary>
    Public Shared Function IsSymmetric(m As Matrix) As Double
        Return CDbl(SymmDiff(m) < 10 ^ -6)
    End Function

    ''' <summary>
    ''' Same conversion as above but with a tolerance chosen by the caller.
    ''' </summary>
    Public Shared Function IsSymmetric(m As Matrix, eps As Double) As Double
        Return CDbl(SymmDiff(m) < eps)
    End Function

    ''' <summary>
    ''' Square root of the sum of the squares of all entries, i.e. the Frobenius norm.
    ''' </summary>
    Public Shared Function Magnitude(ByVal m As Matrix) As Double
        Dim x As Double
        For i As Integer = 0 To m.RowBound
            For j As Integer = 0 To m.ColumnBound
                x += m(i, j) ^ 2
            Next
        Next
        Return Math.Sqrt(x)
    End Function

    ''' <summary>
    ''' Acts on the m argument, not on the instance it is called through.
    ''' </summary>
    Public Sub MultiplyColumn(ByVal m As Matrix, Index As Integer, multiplier As Double)
        For i As Integer = 0 To m.RowBound
            m(i, Index) *= multiplier
        Next
    End Sub

    Public Sub MultiplyRow(ByVal m As Matrix, Index As Integer, multiplier As Double)
        For j As Integer = 0 To m.ColumnBound
            m(Index, j) *= multiplier
        Next
    End Sub

    ''' <summary>
    ''' Copies c into column index of m for rows 0..c.RowBound only, and acts on m rather than on
    ''' the instance.
    ''' </summary>
    Public Sub ReplaceColumn(ByVal m As Matrix, c As Vector, index As Integer)
        For i As Integer = 0 To c.RowBound
            m(i, index) = c(i)
        Next
    End Sub


    ''' <summary>
    ''' Fills row by row without resizing; x must supply at least as many values as destination has
    ''' entries.
    ''' </summary>
    Public Shared Sub SetValues(destination As Matrix, ByVal ParamArray x() As Double)
        Dim i, j, n As Integer
        n = 0
        For i = 0 To destination.RowBound
            For j = 0 To destination.ColumnBound
                destination(i, j) = x(n)
                n += 1
            Next
        Next
    End Sub

    Public Shared Sub SetValues(destination As Matrix, rowBound As Integer, columnBound As Integer, ByVal ParamArray x() As Double)
        ' Resizing first zeroes destination, then the values fill it row by row.
        destination.SetDimensions(rowBound, columnBound)
        Dim i, j, n As Integer
        n = 0
        For i = 0 To destination.RowBound
            For j = 0 To destination.ColumnBound
                destination(i, j) = x(n)
                n += 1
            Next
        Next
    End Sub

    Public Shared Sub SetValues(destination As Matrix, ParamArray columnVectors() As Vector)
        ' Row bound comes from the first vector; column j receives vector j.
        destination.SetDimensions(columnVectors(0).RowBound, columnVectors.Length - 1)
        For j As Integer = 0 To columnVectors.Length - 1
            For i As Integer = 0 To columnVectors(j).RowBound
                destination(i, j) = columnVectors(j)(i)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies the listed rows, or columns when asRowIndices is False, in the order given. Repeats
    ''' are allowed, and the result has indices.Length rows or columns.
    ''' </summary>
    Public Shared Function SubMatrix(ByVal m As Matrix, ByVal indices() As Integer, asRowIndices As Boolean) As Matrix
        Dim i, j, k As Integer
        Dim sm As Matrix

        If asRowIndices Then
            sm = New Matrix(indices.Length - 1, m.ColumnBound)
            k = 0
            For Each i In indices
                For j = 0 To sm.ColumnBound
                    sm(k, j) = m(i, j)
                Next
                k += 1
            Next
        Else
            sm = New Matrix(m.RowBound, indices.Length - 1)
            For i = 0 To sm.RowBound
                k = 0
                For Each j In indices
                    sm(i, k) = m(i, j)
                    k += 1
                Next
            Next
        End If

        Return sm
    End Function

    ''' <summary>
    ''' Splits m into four blocks by a single ascending, duplicate-free index list applied to rows
    ''' and columns alike. Block 0 has rows and columns outside the list, block 1 rows outside and
    ''' columns inside, block 2 rows inside and columns outside, and block 3 both inside.
    ''' </summary>
    Public Shared Function SubMatrices(ByVal m As Matrix, ByVal indices() As Integer) As Matrix()
        Dim k As Integer
        Dim I0, J0, Index As Integer
        ' Slots 0..3 are write cursors into the four blocks, and slot 4 tracks how far the row and
        ' column scans have got through indices.
        Dim I1(4), J1(4) As Integer
        Dim subM(3) As Matrix
        Dim rowIsRequired, colIsRequired As Boolean

        k = UBound(indices, 1) + 1 'Number of rows/columns extracted from original matrix.
        subM(0) = New Matrix(m.RowBound - k, m.ColumnBound - k)
        subM(1) = New Matrix(m.RowBound - k, k - 1)
        ' With m 3x3 and indices {1}, k = 1, so blocks 0..3 are 2x2, 2x1, 1x2 and 1x1.
        subM(2) = New Matrix(k - 1, m.ColumnBound - k)
        subM(3) = New Matrix(k - 1, k - 1)

        For I0 = 0 To m.RowBound
            rowIsRequired = False
            If I1(4) <= UBound(indices, 1) AndAlso I0 = indices(I1(4)) Then
                I1(4) += 1
                rowIsRequired = True
            End If
            J1(4) = 0
            For J0 = 0 To m.ColumnBound
                colIsRequired = False
                If J1(4) <= UBound(indices, 1) AndAlso J0 = indices(J1(4)) Then
                    J1(4) += 1
                    colIsRequired = True
                End If
                Select Case True
                    Case Not rowIsRequired And Not colIsRequired
                        Index = 0
                    Case Not rowIsRequired And colIsRequired
                        Index = 1
                    Case rowIsRequired And Not colIsRequired
                        Index = 2
                    Case rowIsRequired And colIsRequired
                        Index = 3
                End Select
                subM(Index)(I1(Index), J1(Index)) = m(I0, J0)
                ' Each block cursor moves along its row and wraps to the next row after that
                ' block's last column.
                If J1(Index) = subM(Index).ColumnBound Then
                    I1(Index) += 1
                    J1(Index) = 0
                Else
                    J1(Index) = J1(Index) + 1
                End If
            Next J0
        Next I0

        Return subM
    End Function

    Public Shared Function Transpose(ByVal m As Matrix) As Matrix
        Dim t As New Matrix(m.ColumnBound, m.RowBound)
        For i As Integer = 0 To t.RowBound
            For j As Integer = 0 To t.ColumnBound
                ' Element (i, j) of the result is m(j, i), so the bounds are swapped.
                t(i, j) = m(j, i)
            Next
        Next
        Return t
    End Function

    ''' <summary>
    ''' Largest asymmetry over the pairs above the diagonal, relative to m(i, j) unless it is zero;
    ''' m(0, 1) = 2 and m(1, 0) = 1.9 give 0.05. Reading m(j, i) expects a square matrix.
    ''' </summary>
    Public Shared Function SymmDiff(ByVal m As Matrix) As Double
        Dim d As Double
        For i As Integer = 0 To m.RowBound - 1
            For j As Integer = i + 1 To m.ColumnBound
                If m(i, j) = 0 Then
                    d = Math.Max(Math.Abs(m(i, j) - m(j, i)), d)
                Else
                    d = Math.Max(Math.Abs((m(i, j) - m(j, i)) / m(i, j)), d)
                End If

            Next
        Next
        Return d
    End Function

    ''' <summary>
    ''' Divides every entry by the Frobenius norm; an all-zero matrix gives 0/0, which is NaN in
    ''' each entry.
    ''' </summary>
    Public Shared Function UnitMatrix(ByVal m As Matrix) As Matrix
        Dim i, j As Integer
        Dim u As New Matrix(m.RowBound, m.ColumnBound)
        Dim x = Magnitude(m)
        For i = 0 To m.RowBound
            For j = 0 To m.ColumnBound
                u(i, j) = m(i, j) / x
            Next
        Next
        Return u
    End Function

    ''' <summary>
    ''' Has no size limit, unlike ToString. append chooses between appending and overwriting, and
    ''' zero entries are written as 16 blanks.
    ''' </summary>
    Public Shared Sub WriteToFile(m As Matrix, path As String, append As Boolean, Optional format As String = "+0.0000e+00;-0.0000e+00")
        Dim i, j As Integer
        Dim s As String = ""
        Dim sw As New IO.StreamWriter(path, append)
        For i = 0 To m.RowBound
            For j = 0 To m.ColumnBound
                If m.lArray(i, j) = 0 Then
                    sw.Write("".PadRight(16))
                Else
                    sw.Write(m.lArray(i, j).ToString(format).PadRight(16))
                End If
            Next
            sw.Write(vbLf)
        Next
        sw.Close()

    End Sub

    ''' <summary>
    ''' Result of MatrixMultiThreadInvert: the output matrix, a singular flag and the rows whose
    ''' pivots fell below EPS.
    ''' </summary>
    Public Class MatrixInfo
        Private lIsSingular As Boolean
        Private lMatrix As Matrix
        Private lUnstableIndices() As Integer

        ''' <summary> Returns true if matrix singuar/unstable.</summary>
        Public ReadOnly Property IsSingular As Boolean
            Get
                Return lIsSingular
            End Get
        End Property

        Public ReadOnly Property Matrix As Matrix
            Get
                Return lMatrix
            End Get
        End Property

        ''' <summary>
        ''' Returns list of indices for to rows/columns at which pivot 
        ''' element is less than minimum precision limit.
        ''' </summary>
        Public ReadOnly Property UnstableIndices As Integer()
            Get
                ' Returns a copy so that callers cannot change the stored index array.
                Return DirectCast(lUnstableIndices.Clone, Integer())
            End Get
        End Property

        Public Sub New(matrix As Matrix, isSingular As Boolean, unstableIndices() As Integer)
            ' Stores the references as given; the matrix is the caller's buffer, not a copy.
            lMatrix = matrix
            lIsSingular = isSingular
            lUnstableIndices = unstableIndices
        End Sub
    End Class

    ''' <summary>
    ''' Elimination state (current row i, target row j, multiplier x and task code) lives in fields,
    ''' so the pool callback reads the step set by the driving loop. Each callback works only on a
    ''' column range k0..k1 of those rows.
    ''' </summary>
    Public Class MatrixMultiThreadInvert

        Private a(,), aInv(,) As Double
        Private i, j, s, task As Integer

        Private m, mInv As Matrix
        Private matrixInfo As MatrixInfo
        Private x As Double

        ''' <summary>Executes multithreaded inversion algorithm on matrix m. Returns true if matrix appears singular.</summary>
        Public Shared Function Invert(ByRef m As Matrix, ByRef mInv As Matrix, preserveM As Boolean) As MatrixInfo
            Dim ThreadInv As New MatrixMultiThreadInvert
            If preserveM Then
                ' With preserveM False the elimination runs directly on m's array, leaving m's
                ' entries changed.
                ThreadInv.m = m.Clone
            Else
                ThreadInv.m = m
            End If
            ' mInv is zeroed and filled in place, so it must already have m's bounds, since Clear
            ' keeps mInv's own bounds.
            If mInv Is Nothing Then
                Throw New NullReferenceException("mInv must be initialized.")
            Else
                ThreadInv.mInv = mInv
            End If
            ' Row bounds under 10 (up to 10 rows) skip the thread pool.
            If m.RowBound < 10 Then
                ThreadInv.RunSingleThread()
            Else
                ThreadInv.Run()
            End If
            Return ThreadInv.matrixInfo
        End Function

        Private Sub New()
        End Sub

        Private Sub Run()
            s = m.RowBound
            a = m.lArray
            ' Clear replaces mInv's array, so aInv has to be read after it; the other order would
            ' leave aInv pointing at the discarded array.
            Clear(mInv)
            aInv = mInv.lArray

            Dim singFlag As Boolean

            'Create Identity
            For i = 0 To s
                aInv(i, i) = 1
            Next

            'List of singular indices.
            Dim sngIndices As New List(Of Integer)(New Integer() {})

            'Create Upper triangular matrix:
            Dim ptp As ThreadPool = ThreadPool.GetThreadPoolGivenTaskCount(AddressOf Run, s + 1, 4)
            For i = s To 0 Step -1
                x = a(i, i)
                ' Rows with a pivot under EPS are recorded and skipped instead of aborting, so the
                ' result matrix is still returned with the flag set.
                If Math.Abs(x) < m.EPS Then
                    'This is the case when matrix is singular or severely unstable:
                    sngIndices.Add(i, False)
                    singFlag = True
                Else
                    ' task, i, j and x must be set before each RunAll, because the workers read
                    ' them from fields.
                    task = 0
                    ptp.RunAll()
                    'Clears columns below i; does nothing to those above i
                    For j = i - 1 To 0 Step -1
                        x = a(j, i)
                        If x <> 0 Then
                            task = 1
                            ptp.RunAll()
                        End If
                    Next
                End If
                ' Thread.Sleep(0) gives up the rest of the current time slice between rows.
                Threading.Thread.Sleep(0)
            Next

            'Remove lower triangle elements in parallel.
            For i = 0 To s - 1
                For j = i + 1 To s
                    x = a(j, i)
                    If x <> 0 Then
                        task = 2
                        ptp.RunAll()
                    End If
                Next
                Threading.Thread.Sleep(0)
            Next

            ' Pool is stopped once, after both passes.
            ptp.Stop()

            matrixInfo = New MatrixInfo(mInv, singFlag, sngIndices.ToArray)

        End Sub

        ''' <summary>
        ''' Same elimination as Run, calling the tasks directly over the full column range 0..s.
        ''' </summary>
        Private Sub RunSingleThread()
            s = m.RowBound
            a = m.lArray
            Clear(mInv)
            aInv = mInv.lArray

            Dim singFlag As Boolean


            'Create Identity
            For i = 0 To s
                aInv(i, i) = 1
            Next

            'List of singular indices.
            Dim sngIndices As New List(Of Integer)(New Integer() {})

            'Create Upper triangular matrix:
            For i = s To 0 Step -1
                x = a(i, i)
                If Math.Abs(x) < m.EPS Then
                    'This is the case when matrix is singular or severely unstable:
                    sngIndices.Add(i, False)
                    singFlag = True
                Else
                    task = 0
                    Task0(0, s)
                    'Clears columns below i; does nothing to those above i
                    For j = i - 1 To 0 Step -1
                        x = a(j, i)
                        If x <> 0 Then
                            Task1(0, s)
                        End If
                    Next
                End If
            Next

            'Remove lower triangle elements.
            For i = 0 To s - 1
                For j = i + 1 To s
                    x = a(j, i)
                    If x <> 0 Then
                        Task2(0, s)
                    End If
                Next
            Next

            matrixInfo = New MatrixInfo(mInv, singFlag, sngIndices.ToArray)

        End Sub

        ''' <summary>
        ''' Dispatches on the shared task field: 0 scales the pivot row, 1 eliminates above, 2
        ''' back-substitutes into aInv.
        ''' </summary>
        Private Sub Run(args As ThreadPool.TaskArgsIndexRange)
            Select Case task
                Case 0
                    Task0(args.Index0, args.Index1)
                Case 1
                    Task1(args.Index0, args.Index1)
                Case 2
                    Task2(args.Index0, args.Index1)
            End Select
        End Sub

        ''' <summary>
        ''' Divides by x, not by a(i, i), so scaling a(i, i) during the loop does not change the
        ''' divisor for later columns or other ranges.
        ''' </summary>
        Private Sub Task0(k0 As Integer, k1 As Integer)
            For k As Integer = k0 To k1
                a(i, k) /= x
                Me.aInv(i, k) /= x
            Next
        End Sub

        ''' <summary>
        ''' x was read from a(j, i) before the call, so zeroing that entry during the loop does not
        ''' change the multiplier.
        ''' </summary>
        Private Sub Task1(k0 As Integer, k1 As Integer)
            For k As Integer = k0 To k1
                a(j, k) -= a(i, k) * x
                Me.aInv(j, k) -= Me.aInv(i, k) * x
            Next
        End Sub

        ''' <summary>
        ''' Only aInv changes here; a stays in its triangular form.
        ''' </summary>
        Private Sub Task2(k0 As Integer, k1 As Integer)
            For k As Integer = k0 To k1
                Me.aInv(j, k) -= Me.aInv(i, k) * x
            Next
        End Sub
    End Class

    ''' <summary>Multithreaded out-of-place matrix multiplication.</summary>
    ''' <remarks>Multiplies A*B, storing answer in retC (retC must already be inititalized and have dimensions retC.Rowbound = m.Rowbound, retC.columnbound = m1.colbound). </remarks>
    Public Class MatrixMultiThreadMultiplyMM
        ''' <summary>
        ''' References to the caller's input arrays, read but not written during the product.
        ''' </summary>
        Private ma(,), ma1(,) As Double
        Private retM As Matrix
        Private rb, cb, s As Integer

        ''' <summary>
        ''' retM must already be allocated with bounds m.RowBound by m1.ColumnBound; the inner bound
        ''' s comes from m.ColumnBound. Result row bounds under 10 are computed on the calling
        ''' thread.
        ''' </summary>
        Public Shared Sub Multiply(ByRef m As Matrix, ByRef m1 As Matrix, ByRef retM As Matrix)
            Dim tm As New MatrixMultiThreadMultiplyMM
            tm.ma = m.lArray
            tm.ma1 = m1.lArray

            tm.retM = retM

            tm.rb = retM.RowBound
            tm.cb = retM.ColumnBound
            tm.s = m.ColumnBound

            If tm.rb < 10 Then
                tm.Task(0, tm.rb)
                Exit Sub
            End If
            Dim threadPool As ThreadPool = ThreadPool.GetThreadPoolGivenTaskCount(AddressOf tm.Run, tm.rb + 1, 4)
            threadPool.RunAll()
            threadPool.Stop()

        End Sub

        Private Sub New()
        End Sub

        Private Sub Run(args As ThreadPool.TaskArgsIndexRange)
            Task(args.Index0, args.Index1)
        End Sub

        ''' <summary>
        ''' Loop variables and the accumulator are locals, so concurrent calls share only the input
        ''' arrays and retM.
        ''' </summary>
        Private Sub Task(i0 As Integer, i1 As Integer)
            Dim i, j, k As Integer
            Dim x As Double
            For i = i0 To i1
                For j = 0 To cb
                    x = 0
                    For k = 0 To s
                        x += ma(i, k) * ma1(k, j)
                    Next
                    retM(i, j) = x
                Next
            Next
        End Sub
    End Class

    ''' <summary>Multithreaded matrix vector multiplication.</summary>
    Public Class MatrixMultiThreadMultiplyMV
        ''' <summary>
        ''' References to the caller's matrix array and vectors; retV is written in place.
        ''' </summary>
        Private ma(,) As Double
        Private v, retV As Vector
        Private s As Integer

        ''' <summary>
        ''' s = v.RowBound serves as both the inner bound and the last row computed, so only
        ''' retV(0..v.RowBound) is filled, which treats m as square.
        ''' </summary>
        Public Shared Sub Multiply(ByRef m As Matrix, ByRef v As Vector, ByRef retV As Vector)
            Dim tm As New MatrixMultiThreadMultiplyMV
            tm.ma = m.lArray
            tm.v = v
            tm.retV = retV
            tm.s = v.RowBound

            If tm.s < 10 Then
                tm.Task(0, tm.s)
                Exit Sub
            End If
            Dim threadPool As ThreadPool = ThreadPool.GetThreadPoolGivenTaskCount(AddressOf tm.Run, tm.s + 1, 4)
            threadPool.RunAll()
            threadPool.Stop()
        End Sub

        Private Sub New()
        End Sub

        Private Sub Run(args As ThreadPool.TaskArgsIndexRange)
            Task(args.Index0, args.Index1)
        End Sub

        ''' <summary>
        ''' Each result entry is the dot product of row i of m with v, summed in the local x.
        ''' </summary>
        Private Sub Task(i0 As Integer, i1 As Integer)
            Dim i, k As Integer
            Dim x As Double
            For i = i0 To i1
                x = 0
                For k = 0 To s
                    x += ma(i, k) * v(k)
                Next
                retV(i) = x
            Next
        End Sub

    End Class

End Class
