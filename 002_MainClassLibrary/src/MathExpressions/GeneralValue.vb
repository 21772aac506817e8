' Holds one dynamically typed value for the expression evaluator: a Boolean, a number with
' optional units, text, a date, or a two-dimensional array of further values, with lValueType
' naming which field is live. Each typed setter, and SetNumberAndUnits, switches the type, resets
' the fields of other types and raises Changed through OnValueChanged, which also drops the cached
' text comparer. Shared helpers build values (GetNew, SetValue, Assign, TryParse), turn arrays
' into Matrix and vector types, and apply operators through Operate, which hands arrays to
' OperateOnArrays and recurses element by element. ToStringIO writes a prefixed text form that
' TryParse reads back into an equal value.
Imports System.Text

Namespace MathExpressions
    ''' <summary> Stores a Boolean, Number, Text, or Date value. </summary>
    Public Class GeneralValue
        Implements IComparable(Of GeneralValue)
        ' members ------------------------------------------------------------------------------------------------------------------------'
        ''' <summary> Array of values. </summary>
        Protected lArray As GeneralValue(,)
        ''' <summary> Boolean value. </summary>
        Protected lBoolean As Boolean
        ''' <summary> Date value. </summary>
        Protected lDate As Date
        ''' <summary> String used to parse date. </summary>
        Protected dateFormat As String = Nothing
        ''' <summary> If true, then a general value event should be ignored. </summary>
        Protected ignoreChange As Boolean
        ''' <summary>
        ''' True when the last Text assignment also parsed through Units.TryParse. In that case
        ''' lNumber and lUnits hold the parsed quantity while the type stays Text, which is what
        ''' lets Operate treat such text as a number when paired with one.
        ''' </summary>
        Private lIsNumberAsText As Boolean
        ''' <summary> Number value. </summary>
        Protected lNumber As Double
        ''' <summary> String value. </summary>
        Protected lText As String
        ''' <summary>
        ''' Built lazily by CompareTo for Text values and set back to Nothing whenever
        ''' OnValueChanged runs past ignoreChange, so the next text comparison rebuilds it from the
        ''' current lText.
        ''' </summary>
        Private textComparer As AlphaNumericComparable
        ''' <summary> Units of the value. </summary>
        Protected lUnits As Units
        ''' <summary> Value type: Array, Boolean, Date, Number or Text. </summary>
        Private lValueType As ValueTypeEnum
        ' events -------------------------------------------------------------------------------------------------------------------------'
        ''' <summary> Occurs when value changes. </summary>
        Public Event Changed As EventHandler
        ' properties ---------------------------------------------------------------------------------------------------------------------'
        Default Property ArrayItem(i As Integer, j As Integer) As GeneralValue
            Get
                ' Non-array values give Nothing here instead of an exception, but indexes outside
                ' the stored bounds still raise the runtime's index error.
                If lArray Is Nothing Then Return Nothing
                Return lArray(i, j)
            End Get
            Set(value As GeneralValue)
                ' Writes straight into the existing array and raises Changed; the value type is
                ' not checked, so an array must already be held through the Array setter.
                lArray(i, j) = value
                OnValueChanged(New EventArgs)
            End Set
        End Property

        WriteOnly Property Array As GeneralValue(,)
            Set(value As GeneralValue(,))
                ' Rejecting empty arrays keeps both ArrayRowBound and ArrayColumnBound at zero or
                ' above for every held array, since all non-Nothing assignments of lArray pass
                ' through this setter; the many 0-to-bound loops in this class rely on that.
                If value Is Nothing OrElse value.Length = 0 Then Throw New Exception("Specified array is null or has no elements.")
                ' The caller's array is stored by reference, not copied, so later writes to it
                ' show through this value; Clone and Assign build separate copies when that
                ' matters.
                lArray = value
                lValueType = ValueTypeEnum.Array
                lBoolean = False
                lDate = Nothing
                dateFormat = Nothing
                lUnits = Nothing
                lNumber = 0
                lText = ""
                OnValueChanged(New EventArgs)
            End Set
        End Property

        ''' <summary>
        ''' Upper bound of the first (row) dimension, or -1 when no array is held; a 3 x 2 array
        ''' gives 2.
        ''' </summary>
        ReadOnly Property ArrayRowBound As Integer
            Get
                If lArray Is Nothing Then Return -1
                Return lArray.GetUpperBound(0)
            End Get
        End Property

        ''' <summary>
        ''' Upper bound of the second (column) dimension, or -1 without an array; a 3 x 2 array
        ''' gives 1.
        ''' </summary>
        ReadOnly Property ArrayColumnBound As Integer
            Get
                If lArray Is Nothing Then Return -1
                Return lArray.GetUpperBound(1)
            End Get
        End Property

        ''' <summary>
        ''' Element count, rows times columns, or -1 without an array; a 3 x 2 array gives 6.
        ''' </summary>
        ReadOnly Property ArrayLength As Integer
            Get
                If lArray Is Nothing Then Return -1
                Return lArray.Length
            End Get
        End Property

        Property [Boolean] As Boolean
            Set(value As Boolean)
                ' The setter stores the flag, switches the type tag and clears every field
                ' belonging to the other types, so that only lBoolean carries data afterwards,
                ' then raises a single Changed.
                lBoolean = value
                lValueType = ValueTypeEnum.Boolean
                lArray = Nothing
                lDate = Nothing
                dateFormat = Nothing
                lNumber = 0
                lText = ""
                lUnits = Nothing
                OnValueChanged(New EventArgs)
            End Set
            Get
                Return Me.lBoolean
            End Get
        End Property

        Property [Date] As Date
            Set(value As Date)
                lDate = value
                ' The display format is derived once from the date itself and kept in dateFormat,
                ' which ToString passes to Date.ToString; every other setter resets it to Nothing.
                dateFormat = GetDateFormat(lDate)
                lBoolean = False
                lValueType = ValueTypeEnum.Date
                lArray = Nothing
                lNumber = 0
                lText = ""
                lUnits = Nothing
                OnValueChanged(New EventArgs)
            End Set
            Get
                Return Me.lDate
            End Get
        End Property

        ReadOnly Property IsNumberAsText As Integer
            Get
                ' CInt of a Boolean follows Visual Basic rules, so this yields -1 when the text
                ' parsed as a quantity and 0 otherwise, not 1 and 0.
                Return CInt(Me.lIsNumberAsText)
            End Get
        End Property

        ''' <summary>
        ''' A new instance holds no array, text or units, and its type tag keeps the enum's default
        ''' until a setter or shared helper assigns a value.
        ''' </summary>
        Public Sub New()

        End Sub

        Protected Overridable Sub OnValueChanged(e As EventArgs)
            ' While ignoreChange is True, neither the cached comparer is dropped nor Changed
            ' raised; this class only reads the flag, leaving it to derived classes to set it.
            If Me.ignoreChange Then Return
            ' Dropping the comparer here is what keeps CompareTo in step with the current text,
            ' because CompareTo only builds one when none is cached.
            If Me.textComparer IsNot Nothing Then Me.textComparer = Nothing
            RaiseEvent Changed(Me, e)
        End Sub

        Property Number As Double
            Set(value As Double)
                ' lUnits is left as it was, so a number assigned after units keeps those units;
                ' SetNumberAndUnits replaces number and units together with one Changed.
                lNumber = value
                lValueType = ValueTypeEnum.Number
                lArray = Nothing
                lBoolean = False
                lDate = Nothing
                dateFormat = Nothing
                lText = ""
                OnValueChanged(New EventArgs)
            End Set
            Get
                Return Me.lNumber
            End Get
        End Property

        Property Text As String
            Get
                Return Me.lText
            End Get
            Set(value As String)
                ' Besides storing the text, the setter tries Units.TryParse into lNumber and
                ' lUnits, so text that reads as a quantity keeps that quantity while its type
                ' stays Text.
                lText = value
                lValueType = ValueTypeEnum.Text
                lArray = Nothing
                lBoolean = False
                lDate = Nothing
                dateFormat = Nothing
                ' On failure lNumber and lUnits are reset, so no number or units from an earlier
                ' value survive alongside plain text.
                If Units.TryParse(value, lNumber, lUnits) Then
                    lIsNumberAsText = True
                Else
                    lIsNumberAsText = False
                    lNumber = 0
                    lUnits = Nothing
                End If
                OnValueChanged(New EventArgs)
            End Set
        End Property

        Property Units As Units
            Set(value As Units)
                ' Non-null units also turn the value into a Number that keeps whatever lNumber
                ' held; assigning Nothing only strips the units and leaves the type tag alone, so
                ' text or a date keeps its type.
                lUnits = value
                If value IsNot Nothing Then
                    lValueType = ValueTypeEnum.Number
                    lArray = Nothing
                    lBoolean = False
                    lDate = Nothing
                    dateFormat = Nothing
                    lText = ""
                End If
                OnValueChanged(New EventArgs)
            End Set
            Get
                Return Me.lUnits
            End Get
        End Property

        ReadOnly Property ValueType As ValueTypeEnum
            Get
                Return Me.lValueType
            End Get
        End Property
        ' methods ------------------------------------------------------------------------------------------------------------------------'
        Function Clone() As GeneralValue
            ' Assign clones array elements recursively, so the copy shares no elements with this
            ' value; the new object starts with no Changed handlers attached.
            Dim newValue As New GeneralValue
            GeneralValue.Assign(Me, newValue)
            Return newValue
        End Function
        ''' <summary> Compares a general value with another and returns -1 if less, 0 if same, and 1 if more. </summary>
        Function CompareTo(other As GeneralValue) As Integer Implements IComparable(Of GeneralValue).CompareTo
            ' Values of different types are ordered by their ValueTypeEnum order; values of one
            ' type are ordered by their content as below.
            If Me.lValueType = other.lValueType Then
                Select Case Me.lValueType
                    ' Arrays order first by column bound, then by row bound, so a 1 x 3 array
                    ' ranks above a 3 x 1 array before any element is looked at.
                    Case ValueTypeEnum.Array
                        'compare the dimensions
                        Dim comp As Integer = Me.ArrayColumnBound.CompareTo(other.ArrayColumnBound)
                        If comp <> 0 Then Return comp
                        comp = Me.ArrayRowBound.CompareTo(other.ArrayRowBound)
                        If comp <> 0 Then Return comp
                        ' The loop amounts to a row-major lexicographic comparison in which the
                        ' first non-zero element result decides. For [1,5] against [2,3] the first
                        ' pair gives -1 and the second gives 1, which differs, so -1 returns at
                        ' once; for [1,2] against [1,3], comp stays 0 until the second pair sets
                        ' it to -1 and the loop ends with -1.
                        Dim firstSet As Boolean = True
                        Dim value As GeneralValue, otherValue As GeneralValue
                        Dim differenceSign As Integer
                        For i As Integer = 0 To Me.ArrayRowBound
                            For j As Integer = 0 To Me.ArrayColumnBound
                                value = Me.lArray(i, j)
                                otherValue = other.lArray(i, j)
                                If firstSet Then
                                    'the first array difference sets the sign of the value
                                    comp = value.CompareTo(otherValue)
                                    firstSet = False
                                Else
                                    'while earlier elements are equal, the next difference sets the sign.
                                    differenceSign = value.CompareTo(otherValue)
                                    If comp = 0 Then comp = differenceSign
                                    ' Once comp is non-zero, any later pair that disagrees with
                                    ' it, including an equal pair, ends the loop with the sign
                                    ' already found.
                                    If differenceSign <> comp Then Return comp
                                End If
                            Next j
                        Next i
                        'arrays are the same
                        Return comp
                    Case ValueTypeEnum.Boolean
                        Return Me.lBoolean.CompareTo(other.lBoolean)
                    Case ValueTypeEnum.Date
                        Return Me.lDate.CompareTo(other.lDate)
                    Case ValueTypeEnum.Number
                        ' Only lNumber is compared; lUnits take no part, so 1 with any units ranks
                        ' equal to 1 with any other units.
                        Return Me.lNumber.CompareTo(other.lNumber)
                    Case ValueTypeEnum.Text
                        ' Each side builds and caches its own AlphaNumericComparable, so comparing
                        ' also writes into other's cache; both caches are dropped again by their
                        ' own next change.
                        If Me.textComparer Is Nothing Then Me.textComparer = New AlphaNumericComparable(Me.lText, True)
                        If other.textComparer Is Nothing Then other.textComparer = New AlphaNumericComparable(other.lText, True)
                        Return Me.textComparer.CompareTo(other.textComparer)
                    ' Two empty values are always equal.
                    Case ValueTypeEnum.None
                        Return 0
                End Select
            End If
            ' Reached when the types differ, and for a shared type that the Select above does not
            ' list.
            Return Me.lValueType.CompareTo(other.lValueType)
        End Function

        ''' <summary>
        ''' Human-readable form, distinct from the round-trip form of ToStringIO. Arrays print as
        ''' [a,b;c,d], commas between columns and semicolons between rows, with each element using
        ''' its own ToString, so nested arrays nest their brackets.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case Me.lValueType
                Case MathExpressions.ValueTypeEnum.Array
                    Dim a As String = "["
                    For rows As Integer = 0 To Me.ArrayRowBound
                        For columns As Integer = 0 To Me.ArrayColumnBound
                            a &= Me.lArray(rows, columns).ToString
                            If columns <> Me.ArrayColumnBound Then a &= ","
                        Next
                        If rows <> Me.ArrayRowBound Then a &= ";"
                    Next
                    Return a & "]"
                Case MathExpressions.ValueTypeEnum.Boolean
                    Return Me.lBoolean.ToString
                Case MathExpressions.ValueTypeEnum.Date
                    ' Uses the format worked out by the Date setter; dates restored through Assign
                    ' or TryParse get it recomputed the same way.
                    Return Me.lDate.ToString(Me.dateFormat)
                Case MathExpressions.ValueTypeEnum.None
                    Return "No value"
                Case MathExpressions.ValueTypeEnum.Number
                    ' A number with units prints as the number, one space, then the units text,
                    ' e.g. 5 followed by the units' own ToString.
                    If Me.lUnits Is Nothing Then Return Me.lNumber.ToString
                    Return Me.lNumber.ToString & " " & Me.lUnits.ToString
                Case MathExpressions.ValueTypeEnum.Text
                    Return Me.lText
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Both operators delegate to CompareTo, so equality follows its rules: values of different
        ''' types are unequal, numbers compare exactly without their units, and texts use the
        ''' alphanumeric comparer.
        ''' </summary>
        Public Shared Operator =(x As GeneralValue, y As GeneralValue) As Boolean
            Return x.CompareTo(y) = 0
        End Operator

        Public Shared Operator <>(x As GeneralValue, y As GeneralValue) As Boolean
            Return x.CompareTo(y) <> 0
        End Operator

        ' shared --------------------------------------------------------------------------------------------------------------------------'
        ''' <summary> Absolute value of a number; its units are kept. </summary>
        Shared Function Abs(value As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' Only numbers qualify; returnValue may be the same object as value, because the
            ' number and units are read as arguments before SetNumberAndUnits overwrites them.
            If value.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Absolute value is only valid for numbers."
                Return False
            End If
            SetNumberAndUnits(returnValue, Math.Abs(value.lNumber), value.lUnits)
            Return True
        End Function

        ''' <summary>
        ''' Copies source into destination through destination's setters, so destination raises
        ''' Changed and loses its previous content of other types.
        ''' </summary>
        Shared Sub Assign(ByVal source As GeneralValue, ByVal destination As GeneralValue)
            Select Case source.lValueType
                Case MathExpressions.ValueTypeEnum.Array
                    ' Arrays are rebuilt element by element with Clone, giving destination its own
                    ' deep copy rather than a shared reference.
                    Dim value(source.ArrayRowBound, source.ArrayColumnBound) As GeneralValue
                    For rows As Integer = 0 To source.ArrayRowBound
                        For columns As Integer = 0 To source.ArrayColumnBound
                            value(rows, columns) = source.lArray(rows, columns).Clone
                        Next
                    Next
                    destination.Array = value
                Case MathExpressions.ValueTypeEnum.Boolean
                    destination.Boolean = source.lBoolean
                Case MathExpressions.ValueTypeEnum.Date
                    destination.Date = source.lDate
                Case MathExpressions.ValueTypeEnum.None
                    GeneralValue.Clear(destination)
                Case MathExpressions.ValueTypeEnum.Number
                    GeneralValue.SetNumberAndUnits(destination, source.lNumber, source.lUnits)
                Case MathExpressions.ValueTypeEnum.Text
                    ' Text goes through the Text setter, which re-parses any quantity in it
                    ' instead of copying lNumber and lUnits across.
                    destination.Text = source.Text
            End Select
        End Sub

        Shared Sub Assign(source As String, dest As GeneralValue)
            ' Tries Double, Boolean, Date, then number with units, falling back to text; "12"
            ' becomes a number and "true" a Boolean. Because properties are passed ByRef, Visual
            ' Basic writes each one back through its setter after every TryParse, so failed
            ' attempts also run setters and raise Changed, and the setter of the attempt that
            ' succeeds fixes the final type.
            If Double.TryParse(source, dest.Number) Then Exit Sub
            If Boolean.TryParse(source, dest.Boolean) Then Exit Sub
            If Date.TryParse(source, dest.Date) Then Exit Sub
            ' lUnits is a field, so TryParse fills it directly; the copy-back through the Number
            ' setter then sets the number and type while leaving those units in place.
            If Units.TryParse(source, dest.Number, dest.lUnits) Then Exit Sub
            dest.Text = source
        End Sub

        ''' <summary>
        ''' Resets every field directly and raises one Changed at the end; assigning Nothing to the
        ''' numeric, Boolean and Date fields gives their type defaults.
        ''' </summary>
        Shared Sub Clear(gv As GeneralValue)
            gv.lValueType = ValueTypeEnum.None
            gv.lUnits = Nothing
            gv.lNumber = Nothing
            gv.lBoolean = Nothing
            gv.lDate = Nothing
            gv.lText = ""
            gv.lArray = Nothing
            gv.OnValueChanged(New EventArgs)
        End Sub

        ''' <summary>
        ''' Shared form of CompareTo, usable where a comparison delegate is expected.
        ''' </summary>
        Shared Function Compare(x As GeneralValue, y As GeneralValue) As Integer
            Return x.CompareTo(y)
        End Function

        ''' <summary>
        ''' Builds a Matrix from the array bounds in the units of element (0,0); each later element
        ''' is converted into those units with Units.TryConvert. Any non-number or unconvertible
        ''' element fails with errorMessage set; retMatrix is assigned only on success, while
        ''' retUnits may already hold the first element's units after a failure.
        ''' </summary>
        Shared Function ConvertToMatrix(gv As GeneralValue, ByRef retMatrix As Matrix,
                                        ByRef retUnits As Units, ByRef errorMessage As String) As Boolean
            If gv.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Value is not array type."
                Return False
            End If
            Dim value As GeneralValue
            Dim valueNumber As Double
            Dim resultMatrix As New Matrix(gv.ArrayRowBound, gv.ArrayColumnBound)
            For i As Integer = 0 To gv.ArrayRowBound
                For j As Integer = 0 To gv.ArrayColumnBound
                    value = gv(i, j)
                    If value.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Matrix element not numeric."
                        Return False
                    End If
                    If i = 0 AndAlso j = 0 Then
                        retUnits = value.Units
                        valueNumber = value.Number
                    Else
                        If Not Units.TryConvert(value.Number, value.Units, retUnits, valueNumber) Then
                            errorMessage = "Arguments must have compatible units ."
                            Return False
                        End If
                    End If
                    resultMatrix(i, j) = valueNumber
                Next
            Next
            retMatrix = resultMatrix
            Return True
        End Function

        ''' <summary>
        ''' Unwraps the read-only wrapper's inner value and forwards to the GeneralValue overload
        ''' below.
        ''' </summary>
        Shared Function ConvertToNumberArray(gv As GeneralValueReadOnly, ByRef retVals As Double(),
                                         ByRef retUnits As Units, errorMessage As String) As Boolean
            Return GeneralValue.ConvertToNumberArray(gv.gv, retVals, retUnits, errorMessage)
        End Function
        ''' <summary> If the value is an array with a single column or row, all elements must be a number with units compatible with the first number's units such that it can be added to or subtracted from the first number's value. </summary>
        Shared Function ConvertToNumberArray(gv As GeneralValue, ByRef retVals As Double(),
                                         ByRef retUnits As Units, ByRef errorMessage As String) As Boolean
            If gv.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Value is not an array type."
                Return False
            End If
            With gv
                ' Only a single row or a single column passes; a 1 x 1 array passes too and gives
                ' a one-element result.
                If .ArrayColumnBound > 0 AndAlso .ArrayRowBound > 0 Then
                    errorMessage = "Value is a matrix."
                    Return False
                End If
                Dim value As GeneralValue, isRow As Boolean, n As Integer
                ' With more than one column the values are read along row 0, otherwise down column
                ' 0, with isRow True in the second case. For a 1 x 4 array n is 3 and elements
                ' (0,0) to (0,3) are read.
                If .ArrayColumnBound > 0 Then
                    n = .ArrayColumnBound
                    isRow = False
                Else
                    n = .ArrayRowBound
                    isRow = True
                End If
                ' ReDim sizes retVals to n + 1 elements, one per entry read.
                ReDim retVals(n)
                retUnits = Nothing
                For i As Integer = 0 To n
                    If isRow Then
                        value = .ArrayItem(i, 0)
                    Else
                        value = .ArrayItem(0, i)
                    End If
                    If value.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Vector element is not numeric."
                        Return False
                    End If
                    ' The first element's units become the target and its number is kept as is;
                    ' every later element is expressed in those units, so a first element in
                    ' metres makes the whole result come back in metres.
                    If i = 0 Then
                        retUnits = value.Units
                        retVals(i) = value.Number
                    Else
                        If Not Units.TryConvert(value.Number, value.Units, retUnits, retVals(i)) Then
                            errorMessage = "Arguments must have compatible units ."
                            Return False
                        End If
                    End If
                Next i
            End With
            Return True
        End Function
        ''' <summary> If the value is an array with a single column or row, all elements must be a number with units compatible with the first number's units such that it can be added to or subtracted from the first number's value. </summary>
        Shared Function ConvertToVector(gv As GeneralValueReadOnly, ByRef retVector As VectorBase, ByRef retUnits As Units, errorMessage As String) As Boolean
            Return ConvertToVector(gv.gv, retVector, retUnits, errorMessage)
        End Function
        ''' <summary> If the value is an array with a single column or row, all elements must be a number with units compatible with the first number's units such that it can be added to or subtracted from the first number's value. </summary>
        Shared Function ConvertToVector(gv As GeneralValue, ByRef retVector As VectorBase, ByRef retUnits As Units,
                                        ByRef errorMessage As String) As Boolean
            ' Same row-or-column rules as ConvertToNumberArray, except that a single entry is
            ' rejected and the entry count picks the result type.
            If gv.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Value is not an array type."
                Return False
            End If
            With gv
                If .ArrayColumnBound > 0 AndAlso .ArrayRowBound > 0 Then
                    errorMessage = "Value is a matrix."
                    Return False
                End If
                Dim value As GeneralValue, isRow As Boolean, n As Integer
                If .ArrayColumnBound > 0 Then
                    n = .ArrayColumnBound
                    isRow = False
                ElseIf .ArrayRowBound > 0 Then
                    n = .ArrayRowBound
                    isRow = True
                Else
                    ' A 1 x 1 array has both bounds at zero and lands here.
                    errorMessage = "Value is an array with only one entry."
                    Return False
                End If
                Dim retVals(n) As Double
                retUnits = Nothing
                For i As Integer = 0 To n
                    If isRow Then
                        value = .ArrayItem(i, 0)
                    Else
                        value = .ArrayItem(0, i)
                    End If
                    If value.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Vector element (" & i.ToString & ") is not numeric."
                        Return False
                    End If
                    If i = 0 Then
                        retUnits = value.Units
                        retVals(i) = value.Number
                    Else
                        If Not Units.TryConvert(value.Number, value.Units, retUnits, retVals(i)) Then
                            errorMessage = "Arguments must have compatible units ."
                            Return False
                        End If
                    End If
                Next i
                ' n is the upper bound, so n = 1 means two entries and n = 2 three; four or more
                ' entries produce the general Vector built from retVals.
                If n = 1 Then
                    retVector = New Vector2d(retVals(0), retVals(1))
                ElseIf n = 2 Then
                    retVector = New Vector3d(retVals(0), retVals(1), retVals(2))
                Else
                    retVector = New Vector(retVals)
                End If
            End With
            Return True
        End Function

        Shared Function ConvertToVector2d(gv As GeneralValue, ByRef retVector As Vector2d, ByRef retUnits As Units, ByRef errorMessage As String) As Boolean
            Dim v As VectorBase = Nothing
            If Not ConvertToVector(gv, v, retUnits, errorMessage) Then Return False
            ' The general conversion returns a Vector2d only for exactly two entries, so this
            ' check rejects every other length; both entries end up in the first entry's units.
            If Not GetType(Vector2d).IsAssignableFrom(v.GetType) Then
                errorMessage = "Vector is not two-dimensional."
                Return False
            End If
            retVector = CType(v, Vector2d)
            Return True
        End Function

        Shared Function ConvertToVector2d(gv As GeneralValue, ByRef retVector As Vector2d, ByRef retUnitsX As Units, ByRef retUnitsY As Units, ByRef errorMessage As String) As Boolean
            If gv.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Value is not an array type."
                Return False
            End If
            With gv
                If .ArrayColumnBound > 0 AndAlso .ArrayRowBound > 0 Then
                    errorMessage = "Value is a matrix."
                    Return False
                End If
                Dim value As GeneralValue, isRow As Boolean
                ' Accepts exactly a 1 x 2 or 2 x 1 array and, unlike the overload above, keeps
                ' each entry's own units in retUnitsX and retUnitsY without converting, so the two
                ' components may carry unrelated units.
                If .ArrayColumnBound = 1 AndAlso .ArrayRowBound = 0 Then
                    isRow = False
                ElseIf .ArrayRowBound = 1 AndAlso .ArrayColumnBound = 0 Then
                    isRow = True
                Else
                    ' The message adds one to each bound to report sizes, e.g. a 3 x 1 array for
                    ' bounds 2 and 0.
                    errorMessage = "Value is an array with more than two entries: " & (.ArrayRowBound + 1).ToString & "x" & (.ArrayColumnBound + 1).ToString
                    Return False
                End If
                ' retVector is replaced before the entries are checked, so after a failure it may
                ' hold a partly filled vector.
                retVector = New Vector2d
                For i As Integer = 0 To 1
                    If isRow Then
                        value = .ArrayItem(i, 0)
                    Else
                        value = .ArrayItem(0, i)
                    End If
                    If value.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Vector element (" & i.ToString & ") is not numeric."
                        Return False
                    End If
                    If i = 0 Then
                        retUnitsX = value.Units
                    Else
                        retUnitsY = value.Units
                    End If
                    retVector(i) = value.Number
                Next i
            End With
            Return True
        End Function

        ''' <summary> Converts general value to the appropriate underlying value type. toUnits is used by compiled lambda expressions to check parameter units. </summary>
        Shared Function ExtractValue(gv As GeneralValue, Optional toUnits As Units = Nothing) As Object
            Select Case gv.lValueType
                Case ValueTypeEnum.Boolean
                    Return gv.lBoolean
                Case ValueTypeEnum.Date
                    Return gv.lDate
                Case ValueTypeEnum.None
                    Return Nothing
                Case ValueTypeEnum.Number
                    ' Number results follow three cases: both unit arguments absent returns the
                    ' raw number, both present returns the number converted into toUnits, and
                    ' exactly one present throws. Arrays fall to Case Else and give Nothing.
                    If gv.lUnits Is Nothing AndAlso toUnits Is Nothing Then
                        Return gv.lNumber
                    ElseIf gv.lUnits IsNot Nothing AndAlso toUnits Is Nothing OrElse gv.lUnits Is Nothing AndAlso toUnits IsNot Nothing Then
                        Throw New Exception("Incompatible units")
                    Else
                        Return Units.Convert(gv.lNumber, gv.lUnits, toUnits)
                    End If
                Case ValueTypeEnum.Text
                    Return gv.lText
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Goes through Assign(String), so the type is guessed from the text: a number, a Boolean,
        ''' a date, a number with units, or plain text.
        ''' </summary>
        Shared Function FromString(ByVal s As String) As GeneralValue
            Dim value As New GeneralValue
            GeneralValue.Assign(s, value)
            Return value
        End Function

        ''' <summary>
        ''' Multi-dimensional .NET arrays enumerate in row-major order, so the elements come out row
        ''' by row; the value must hold an array.
        ''' </summary>
        Friend Shared Function GetArrayEnumerator(gv As GeneralValue) As System.Collections.IEnumerator
            Return gv.lArray.GetEnumerator
        End Function
        ''' <summary> Returns a value indicating if an array contains only numeric non-unit values, only numeric units values, only numeric units values with mixed units, or a non-numeric value. If recursive and a numeric array is contained within an array, then the inner array's properties are determined and checked for non-numeric values and units mismatches. </summary>
        Friend Shared Function GetArrayProperties(value As GeneralValue, Optional recursive As Boolean = False) As ArrayPropertiesEnum
            If value.lArray Is Nothing Then Return ArrayPropertiesEnum.NonNumeric
            Dim totalProps As ArrayPropertiesEnum, props As ArrayPropertiesEnum
            Dim firstUnit As Units = Nothing
            ' Starts by assuming numeric with shared units and walks every element once. Any
            ' element that is neither a number nor, when recursive, an array returns NonNumeric at
            ' once. For example [1 m, 2 m] gives Numeric Or SameUnits, [1 m, 2 s] gives Numeric Or
            ' MixedUnits, [1, 2] gives plain Numeric and [1, "a"] gives NonNumeric.
            totalProps = ArrayPropertiesEnum.Numeric Or ArrayPropertiesEnum.SameUnits
            For j As Integer = 0 To value.ArrayRowBound
                For k As Integer = 0 To value.ArrayColumnBound
                    Dim arrayValue As GeneralValue = value.lArray(j, k)
                    If arrayValue.ValueType <> ValueTypeEnum.Number Then
                        If Not recursive OrElse arrayValue.lValueType <> ValueTypeEnum.Array Then
                            Return ArrayPropertiesEnum.NonNumeric
                        Else
                            ' A numeric nested array replaces the running result with its own
                            ' properties rather than merging with it.
                            props = GeneralValue.GetArrayProperties(arrayValue, recursive)
                            If props = ArrayPropertiesEnum.NonNumeric Then Return props
                            totalProps = props
                        End If
                    ElseIf firstUnit Is Nothing Then
                        ' This branch keeps running while firstUnit is Nothing, so firstUnit ends
                        ' up as the units of the first number that has units.
                        firstUnit = arrayValue.lUnits
                    ElseIf totalProps = (ArrayPropertiesEnum.Numeric Or ArrayPropertiesEnum.SameUnits) AndAlso
                                                    firstUnit IsNot Nothing AndAlso Not firstUnit.Equals(arrayValue.lUnits) Then
                        totalProps = ArrayPropertiesEnum.Numeric Or ArrayPropertiesEnum.MixedUnits
                    End If
                Next
            Next
            ' When no element carried units at all, only Numeric is reported, without either units
            ' flag.
            If firstUnit Is Nothing Then Return ArrayPropertiesEnum.Numeric Else Return totalProps
        End Function

        ''' <summary>
        ''' Dispatches through SetValue, so unsupported object types give an empty None value.
        ''' </summary>
        Shared Function GetNew(value As Object) As GeneralValue
            Dim gv As New GeneralValue
            GeneralValue.SetValue(gv, value)
            Return gv
        End Function

        Shared Function GetNew(number As Double) As GeneralValue
            Dim gv As New GeneralValue
            gv.Number = number
            Return gv
        End Function

        ''' <summary>
        ''' Goes through SetNumberAndUnits, so passing Nothing for units gives a plain number, and
        ''' number and units arrive with one Changed.
        ''' </summary>
        Shared Function GetNew(number As Double, units As Units) As GeneralValue
            Dim gv As New GeneralValue
            GeneralValue.SetNumberAndUnits(gv, number, units)
            Return gv
        End Function

        Shared Function GetNew(boolVal As Boolean) As GeneralValue
            Dim gv As New GeneralValue
            gv.Boolean = boolVal
            Return gv
        End Function

        Shared Function GetNew(dateVal As Date) As GeneralValue
            Dim gv As New GeneralValue
            gv.Date = dateVal
            Return gv
        End Function

        Shared Function GetNew(text As String) As GeneralValue
            Dim gv As New GeneralValue
            gv.Text = text
            Return gv
        End Function

        ''' <summary>
        ''' The array is stored by reference and must be non-empty, as enforced by the Array setter.
        ''' </summary>
        Shared Function GetNew(array As GeneralValue(,)) As GeneralValue
            Dim gv As New GeneralValue
            gv.Array = array
            Return gv
        End Function

        Shared Function GetTimeSpan(value As GeneralValue) As TimeSpan
            Dim days, hours, minutes, milliSeconds, seconds As Integer
            Dim numberLeft As Double
            ' Any value that is not a number with time units raises a plain Exception.
            If value.ValueType <> ValueTypeEnum.Number OrElse value.lUnits Is Nothing OrElse
                        value.lUnits.AtomCategory <> Units.AtomCategoryEnum.Time Then
                Throw New Exception
            End If
            ' Splits the quantity into whole parts by repeated floor and scale, starting from its
            ' own unit. For 1.75 days: 1 day, then 0.75 x 24 = 18 hours, then nothing for minutes
            ' and seconds.
            Select Case value.lUnits.AtomType
                Case Units.TimeUnitsEnum.day, Units.TimeUnitsEnum.days
                    numberLeft = value.Number
                    days = CInt(Math.Floor(numberLeft))
                    numberLeft -= days : numberLeft *= 24
                    hours = CInt(Math.Floor(numberLeft))
                    numberLeft -= hours : numberLeft *= 60
                    minutes = CInt(Math.Floor(numberLeft))
                    numberLeft -= minutes : numberLeft *= 60
                    seconds = CInt(Math.Floor(numberLeft))
                    numberLeft -= seconds
                    ' The leftover fraction of a second becomes milliseconds through CInt, which
                    ' rounds to the nearest whole number.
                    milliSeconds = CInt(numberLeft * 1000)
                ' For 2.5 hrs: 2 hours, then 0.5 x 60 = 30 minutes, and zero below.
                Case Units.TimeUnitsEnum.hr, Units.TimeUnitsEnum.hrs
                    numberLeft = value.Number
                    hours = CInt(Math.Floor(numberLeft))
                    numberLeft -= hours : numberLeft *= 60
                    minutes = CInt(Math.Floor(numberLeft))
                    numberLeft -= minutes : numberLeft *= 60
                    seconds = CInt(Math.Floor(numberLeft))
                    numberLeft -= seconds
                    milliSeconds = CInt(numberLeft * 1000)
                Case Units.TimeUnitsEnum.min
                    numberLeft = value.Number
                    minutes = CInt(Math.Floor(numberLeft))
                    numberLeft -= minutes : numberLeft *= 60
                    seconds = CInt(Math.Floor(numberLeft))
                    numberLeft -= seconds
                    milliSeconds = CInt(numberLeft * 1000)
                Case Units.TimeUnitsEnum.s, Units.TimeUnitsEnum.sec
                    numberLeft = value.Number
                    seconds = CInt(Math.Floor(numberLeft))
                    numberLeft -= seconds
                    milliSeconds = CInt(numberLeft * 1000)
                Case Units.TimeUnitsEnum.ms
                    numberLeft = value.Number
                    milliSeconds = CInt(numberLeft)
            End Select
            ' The TimeSpan constructor adds the parts into one total, so a component that rounding
            ' pushed to its limit, such as 1000 milliseconds, simply carries over.
            Return New TimeSpan(days, hours, minutes, seconds, milliSeconds)
        End Function

        ''' <summary>
        ''' Maps the type tag to the .NET type ExtractValue returns; None and Array have no such
        ''' type and give Nothing.
        ''' </summary>
        Shared Function GetValueType(gv As GeneralValue) As Type
            Select Case gv.lValueType
                Case ValueTypeEnum.Boolean
                    Return GetType(Boolean)
                Case ValueTypeEnum.Date
                    Return GetType(Date)
                Case ValueTypeEnum.None
                    Return Nothing
                Case ValueTypeEnum.Number
                    Return GetType(Double)
                Case ValueTypeEnum.Text
                    Return GetType(String)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary> Inverts the underlying array and returns it in the return value. Value must be array. This method is unaware if the value
        ''' is a literal or not. No check is performed on the array, besides checking whether it is not square. Given the array arguments,
        ''' a mixed value is excluded, so an array only has numbers and no units, numbers with the same units, or numbers with some units different
        ''' that have conversion constants. This is not checked here, nor checked are compatible units for all values of the array. </summary>
        Friend Shared Function InvertMatrixArray(value As GeneralValue, props As ArrayPropertiesEnum, ByRef returnValue As GeneralValue,
                                                 ByRef errorMessage As String) As Boolean
            ' Only square arrays are accepted. props, as produced by GetArrayProperties, picks one
            ' of three paths: mixed units, one shared unit, or plain numbers.
            If value.ArrayColumnBound <> value.ArrayRowBound Then
                errorMessage = "A " & value.ArrayColumnBound.ToString & "x" & value.ArrayRowBound.ToString & " matrix is not invertable."
                Return False
            End If
            'convert array to matrix with common units
            Dim m As New Matrix(value.ArrayRowBound, value.ArrayColumnBound)
            Dim unit As Units = Nothing
            Dim invM As Matrix = Nothing
            ' With mixed units each entry is multiplied by its unit's ConversionConstant before
            ' inverting, so Matrix.Inverse works on numbers in one consistent scale.
            If (props And ArrayPropertiesEnum.MixedUnits) <> 0 Then
                Dim c(m.RowBound, m.ColumnBound) As Double
                Dim un(m.RowBound, m.ColumnBound) As Units
                For i As Integer = 0 To m.RowBound
                    For j As Integer = 0 To m.ColumnBound
                        unit = value.ArrayItem(i, j).Units
                        If unit Is Nothing Then
                            ' The reciprocal units and constant of entry (i,j) are stored at
                            ' (j,i), so entry (i,j) of the inverse takes the reciprocal of entry
                            ' (j,i)'s units; a unitless entry contributes Nothing and constant 1.
                            un(j, i) = Nothing
                            c(j, i) = 1
                            m(i, j) = value.ArrayItem(i, j).Number
                        Else
                            un(j, i) = Units.GetUnitsRaisedToPower(unit, -1)
                            c(j, i) = unit.ConversionConstant
                            m(i, j) = value.ArrayItem(i, j).Number * unit.ConversionConstant
                        End If
                    Next
                Next
                'find inverse of matrix
                If Not Matrix.Inverse(m, invM, errorMessage) Then
                    Return False
                End If
                'convert back to original units
                Dim mixedArray(m.RowBound, m.RowBound) As GeneralValue
                ' returnValue holds a reference to mixedArray, so filling mixedArray in the loop
                ' below fills the returned value.
                returnValue.Array = mixedArray
                For i As Integer = 0 To m.RowBound
                    For j As Integer = 0 To m.ColumnBound
                        ' Each inverse entry is scaled by the stored constant and paired with the
                        ' stored reciprocal units.
                        mixedArray(i, j) = GeneralValue.GetNew(invM(i, j) * c(i, j), un(i, j))
                    Next
                Next
                Return True
            End If
            'convert array to matrix without units
            For i As Integer = 0 To m.RowBound
                ' Without mixed units the raw numbers are inverted directly; any common unit is
                ' restored afterwards.
                For j As Integer = 0 To m.ColumnBound
                    m(i, j) = value.ArrayItem(i, j).Number
                Next
            Next
            'find inverse of matrix
            If Not Matrix.Inverse(m, invM, errorMessage) Then
                Return False
            End If
            'convert to common units
            unit = Nothing
            If (props And ArrayPropertiesEnum.SameUnits) <> 0 Then
                ' With one shared unit u every inverse entry gets u raised to -1, so a matrix in
                ' metres yields an inverse in reciprocal metres; without SameUnits the result
                ' stays unitless.
                unit = Units.GetUnitsRaisedToPower(value.ArrayItem(0, 0).Units, -1)
            End If
            ' As above, returnValue refers to invArray before the loop fills it.
            Dim invArray(m.RowBound, m.RowBound) As GeneralValue
            returnValue.Array = invArray
            For i As Integer = 0 To m.RowBound
                For j As Integer = 0 To m.ColumnBound
                    invArray(i, j) = GeneralValue.GetNew(invM(i, j), unit)
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' Applies a binary operator and writes the result into returnValue, returning False with
        ''' errorMessage on failure. Arrays go element-wise first; then mixed types are resolved
        ''' (numeric text, date plus time, or a fixed unequal result); then units are reconciled for
        ''' numbers; finally the operator runs by type. returnValue may be one of the operands.
        ''' </summary>
        Shared Function Operate(value0 As GeneralValue, ot As OperatorTypeEnum, value1 As GeneralValue,
                                ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' one or value array? ---------------------------------------------------------------'
            'if one values is an array, the other value will be broadcast to the array
            If value0.ValueType = ValueTypeEnum.Array OrElse value1.ValueType = ValueTypeEnum.Array Then
                ' Broadcasting and bounds rules live in OperateOnArrays, which calls back into
                ' this function for each element pair.
                Return GeneralValue.OperateOnArrays(value0, ot, value1, returnValue, errorMessage)
            End If
            ' not matching types? ---------------------------------------------------------------'
            If value0.ValueType <> value1.ValueType Then
                'text number? ------------------------------------------------------------------'
                If value0.ValueType = ValueTypeEnum.Text AndAlso value1.ValueType = ValueTypeEnum.Number Then
                    ' Text that parsed as a quantity is briefly retagged as a Number so the
                    ' recursive call uses its lNumber and lUnits; if its text parsed to 3, then
                    ' text plus 4 gives 7.
                    If value0.lIsNumberAsText Then
                        value0.lValueType = ValueTypeEnum.Number
                        ' If the numeric attempt fails, the result falls back to concatenated text
                        ' and the call still reports success.
                        If Not Operate(value0, ot, value1, returnValue, errorMessage) Then
                            returnValue.Text = value0.lText & value1.ToString
                        End If
                        ' The tag is restored unless returnValue is value0 itself, whose tag the
                        ' result's setter has already rewritten.
                        If returnValue IsNot value0 Then value0.lValueType = ValueTypeEnum.Text
                        Return True
                    Else
                        Select Case ot
                            ' Non-numeric text with a number can only be joined or tested for
                            ' equality; text abc plus 5 gives abc5.
                            Case OperatorTypeEnum.Plus : returnValue.Text = value0.lText & value1.ToString : Return True
                            Case OperatorTypeEnum.Equals : returnValue.Boolean = False : Return True
                            Case OperatorTypeEnum.NotEqual : returnValue.Boolean = True : Return True
                            Case Else
                                errorMessage = "Value types '" & value0.ValueType.ToString & "' and '" & value1.ValueType.ToString &
                                        "' are not compatible with operator '" & ot.ToString & "'."
                                Return False
                        End Select
                    End If
                End If
                If value0.ValueType = ValueTypeEnum.Number AndAlso value1.ValueType = ValueTypeEnum.Text Then
                    ' Mirror of the text-number case with the text on the right; concatenation
                    ' keeps the left-to-right order.
                    If value1.lIsNumberAsText Then
                        value1.lValueType = ValueTypeEnum.Number
                        If Not Operate(value0, ot, value1, returnValue, errorMessage) Then
                            returnValue.Text = value0.ToString & value1.lText
                        End If
                        If returnValue IsNot value1 Then value1.lValueType = ValueTypeEnum.Text
                        Return True
                    Else
                        Select Case ot
                            Case OperatorTypeEnum.Plus : returnValue.Text = value0.ToString & value1.lText : Return True
                            Case OperatorTypeEnum.Equals : returnValue.Boolean = False : Return True
                            Case OperatorTypeEnum.NotEqual : returnValue.Boolean = True : Return True
                            Case Else
                                errorMessage = "Value types '" & value0.ValueType.ToString & "' and '" & value1.ValueType.ToString &
                                        "' are not compatible with operator '" & ot.ToString & "'."
                                Return False
                        End Select
                    End If
                End If
                'date and time? ----------------------------------------------------------------'    
                If value0.ValueType = ValueTypeEnum.Date AndAlso value1.ValueType = ValueTypeEnum.Number AndAlso
                            value1.lUnits IsNot Nothing AndAlso value1.lUnits.AtomCategory = Units.AtomCategoryEnum.Time Then
                    ' A date plus or minus a time quantity moves the date by the span GetTimeSpan
                    ' builds, so adding 1.5 days moves it 1 day and 12 hours.
                    Dim timeSpanValue As TimeSpan = GeneralValue.GetTimeSpan(value1)
                    Select Case ot
                        Case OperatorTypeEnum.Plus : returnValue.Date = value0.Date + timeSpanValue : Return True
                        Case OperatorTypeEnum.Minus : returnValue.Date = value0.Date - timeSpanValue : Return True
                        Case Else
                            errorMessage = "Value types '" & value0.ValueType.ToString & "' and '" & value1.ValueType.ToString &
                                    "' are not compatible with operator '" & ot.ToString & "'."
                            Return False
                    End Select
                End If
                'different types equal or not equal? -------------------------------------------'
                Select Case ot
                    ' Any other pair of different types can only be tested for equality, which
                    ' gives False for Equals and True for NotEqual.
                    Case OperatorTypeEnum.Equals : returnValue.Boolean = False : Return True
                    Case OperatorTypeEnum.NotEqual : returnValue.Boolean = True : Return True
                    Case Else
                        errorMessage = "Value types '" & value0.ValueType.ToString & "' and '" & value1.ValueType.ToString &
                                "' are not compatible with operator '" & ot.ToString & "'."
                        Return False
                End Select
            End If
            ' get new units, combine units and changes ------------------------------------------'
            Dim newUnits As Units = Nothing, combinedConversionConstant As Double = 1
            ' combinedConversionConstant scales value1 into value0's units for additive and
            ' comparison operators, or carries the factor that Combine returns for products and
            ' quotients; newUnits are the units of a numeric result.
            Dim unit0 As Units = value0.Units, unit1 As Units = value1.Units
            'get rid of degrees and radians mismatch because we don't want degree and radian variables to have units. if a degree or radian unit is
            'input by the user, relative to a degree or radian variable, then the degree or radian type is interpreted on the field level and the units are removed. 
            'however a user can input too many radians and degrees in a product or quotient operation, etc... 
            If unit0 Is Units.RadianUnits AndAlso unit1 IsNot Units.DegreeUnits Then
                ' Only the exact RadianUnits instance is matched here, and the unit is removed
                ' just from this local copy, so the operand values keep their own units.
                unit0 = Nothing
            ElseIf unit0 IsNot Units.DegreeUnits AndAlso unit1 = Units.RadianUnits Then
                unit1 = Nothing
            End If
            If value0.ValueType = ValueTypeEnum.Number Then
                ' The units step runs only for numbers that carry units on at least one side;
                ' otherwise the factor stays 1 and newUnits Nothing.
                If unit0 IsNot Nothing OrElse unit1 IsNot Nothing Then
                    Select Case ot
                        Case OperatorTypeEnum.Equals, OperatorTypeEnum.Plus, OperatorTypeEnum.Minus, OperatorTypeEnum.GreaterThan,
                             OperatorTypeEnum.GreaterThanOrEqual, OperatorTypeEnum.LessThan, OperatorTypeEnum.LessThanOrEqual,
                             OperatorTypeEnum.NotEqual, OperatorTypeEnum.Colon, OperatorTypeEnum.EqualsApprox
                            ' With a zero on either side no compatibility check is made: 0 + 5 m
                            ' gives 5 m. For comparisons and Colon newUnits is Nothing, so a Colon
                            ' range built here has unitless elements.
                            If value0.Number = 0 OrElse value1.Number = 0 Then
                                ' if one is zero, then the conversion constant is 1 and the units become one of the value's units.
                                combinedConversionConstant = 1
                                If ot = OperatorTypeEnum.Plus OrElse ot = OperatorTypeEnum.Minus Then
                                    If value0.Number = 0 Then newUnits = unit1 Else newUnits = unit0
                                Else
                                    newUnits = Nothing
                                End If
                            Else
                                'if both are not zero, then the units must be compatible
                                If Not Units.CanConvertStrict(unit1, unit0) Then
                                    ' Reached only when both sides are non-zero and
                                    ' Units.CanConvertStrict rejects the pair, e.g. metres against
                                    ' seconds.
                                    errorMessage = "For adding, subtracting and logical operations, expressions must have compatible units."
                                    Return False
                                End If
                                ' The factor converts value1 into unit0; if km to m gives 1000,
                                ' then 2 m + 3 km becomes 2 + 3 x 1000 = 3002 m.
                                combinedConversionConstant = Units.GetConversionConstant(unit1, unit0)
                                If ot = OperatorTypeEnum.Plus OrElse ot = OperatorTypeEnum.Minus Then
                                    newUnits = unit0
                                Else
                                    newUnits = Nothing
                                End If
                            End If
                        Case OperatorTypeEnum.Times, OperatorTypeEnum.TimesImplied
                            ' Any product with a zero is unitless; otherwise one missing unit
                            ' takes the other side's units, and two units are merged by
                            ' Units.Combine, which also supplies the factor.
                            If value0.Number = 0 OrElse value1.Number = 0 Then
                                'all products with a zero go to zero.
                                newUnits = Nothing
                            ElseIf unit0 Is Nothing Then
                                newUnits = unit1
                            ElseIf unit1 Is Nothing Then
                                newUnits = unit0
                            Else
                                'combine the units. there is the possibility that both bases are degrees, thus a 
                                Units.Combine(unit0, unit1, newUnits, combinedConversionConstant)
                            End If
                        Case OperatorTypeEnum.DividedBy
                            ' A zero numerator gives a unitless zero; a plain number over units
                            ' gives the reciprocal units, and two units combine with the divisor's
                            ' units raised to -1.
                            If value0.Number = 0 Then
                                newUnits = Nothing
                            ElseIf unit0 Is Nothing Then
                                ' A plain number over degrees drops the units and folds the
                                ' reciprocal of the degree conversion constant into the factor
                                ' instead of producing inverse degrees.
                                If unit1 Is Units.DegreeUnits Then
                                    newUnits = Nothing
                                    combinedConversionConstant = 1 / Units.GetConversionConstant(Units.AngleUnitsEnum.deg)
                                Else
                                    newUnits = Units.GetUnitsRaisedToPower(unit1, -1)
                                End If
                            ElseIf unit1 Is Nothing Then
                                newUnits = unit0
                            Else
                                Units.Combine(unit0, Units.GetUnitsRaisedToPower(unit1, -1), newUnits, combinedConversionConstant)
                            End If
                        Case OperatorTypeEnum.PowerOf
                            ' An exponent with units fails, so the power is always a plain number.
                            If unit1 IsNot Nothing Then
                                errorMessage = "Units not allowed in exponent."
                                Return False
                            End If
                            ' The base units are raised to the exponent's numeric value, so metres
                            ' to the power 3 give cubic metre units.
                            newUnits = Units.GetUnitsRaisedToPower(unit0, value1.Number)
                        Case Else
                            errorMessage = "Operator type '" & ot.ToString & "' not operable on numbers with units."
                            Return False
                    End Select
                End If
            End If
            ' unitless operation ----------------------------------------------------------------'
            Select Case ot
                ' Plus: Booleans and dates are rejected, numbers add value1 scaled into value0's
                ' units, and texts concatenate.
                Case OperatorTypeEnum.Plus
                    Select Case value0.ValueType
                        Case ValueTypeEnum.Boolean : errorMessage = "Plus operator not valid for boolean values." : Return False
                        Case ValueTypeEnum.Date : errorMessage = "Plus operator not valid for date values." : Return False
                        Case ValueTypeEnum.Number : GeneralValue.SetNumberAndUnits(returnValue, value0.Number + value1.Number * combinedConversionConstant, newUnits)
                        Case ValueTypeEnum.Text : returnValue.Text = value0.Text & value1.Text
                    End Select
                Case OperatorTypeEnum.Minus, OperatorTypeEnum.Times, OperatorTypeEnum.TimesImplied, OperatorTypeEnum.DividedBy,
                    OperatorTypeEnum.PowerOf, OperatorTypeEnum.Colon
                    ' Date minus date reports the gap as a number in the largest unit it exceeds,
                    ' tested from years down to milliseconds.
                    If value0.ValueType = ValueTypeEnum.Date AndAlso ot = OperatorTypeEnum.Minus Then
                        Dim dateDifference As TimeSpan = value0.lDate - value1.lDate
                        Dim timeSpanNumber As Double
                        Dim timeSpanUnits As Units
                        ' A gap of 400 days gives 400 / 365.25, about 1.095 yrs; 36 hours gives
                        ' 1.5 days, since TotalDays 1.5 is above 1.
                        If Math.Abs(dateDifference.TotalDays) > 365.25 Then
                            timeSpanNumber = dateDifference.TotalDays / 365.25
                            timeSpanUnits = Units.GetUnits("yrs")
                        ElseIf Math.Abs(dateDifference.TotalDays) > 1 Then
                            timeSpanNumber = dateDifference.TotalDays
                            timeSpanUnits = Units.GetUnits("days")
                        ElseIf Math.Abs(dateDifference.TotalHours) > 1 Then
                            timeSpanNumber = dateDifference.TotalHours
                            timeSpanUnits = Units.GetUnits("hrs")
                        ElseIf Math.Abs(dateDifference.TotalMinutes) > 1 Then
                            timeSpanNumber = dateDifference.TotalMinutes
                            timeSpanUnits = Units.GetUnits("min")
                        ElseIf Math.Abs(dateDifference.TotalSeconds) > 1 Then
                            timeSpanNumber = dateDifference.TotalSeconds
                            timeSpanUnits = Units.GetUnits("sec")
                        Else
                            timeSpanNumber = dateDifference.TotalMilliseconds
                            timeSpanUnits = Units.GetUnits("ms")
                        End If
                        SetNumberAndUnits(returnValue, timeSpanNumber, timeSpanUnits)
                        Return True
                    End If
                    ' Past the date case, Minus, products, quotients, powers and Colon require
                    ' numbers, so Boolean and text operands stop here.
                    If value0.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = ot.ToString & " operator is only valid for numbers."
                        Return False
                    End If
                    Select Case ot
                        Case OperatorTypeEnum.Minus : GeneralValue.SetNumberAndUnits(returnValue, value0.Number - value1.Number * combinedConversionConstant, newUnits)
                        Case OperatorTypeEnum.Colon
                            ' Colon builds a column array from value0 to value1, converted into
                            ' value0's units, in steps of 1 via Math1.GetNumberRange; each element
                            ' gets newUnits.
                            Dim numberArray() As Double = Math1.GetNumberRange(value0.Number, value1.Number * combinedConversionConstant, 1)
                            Dim gvArray(numberArray.Length - 1, 0) As GeneralValue
                            For i As Integer = 0 To numberArray.Length - 1
                                gvArray(i, 0) = GeneralValue.GetNew(numberArray(i), newUnits)
                            Next i
                            returnValue.Array = gvArray
                        Case OperatorTypeEnum.Times, OperatorTypeEnum.TimesImplied : GeneralValue.SetNumberAndUnits(returnValue, value0.Number * (value1.Number * combinedConversionConstant), newUnits)
                        ' Division applies the factor to the numerator, while products and sums
                        ' apply it to value1.
                        Case OperatorTypeEnum.DividedBy : GeneralValue.SetNumberAndUnits(returnValue, value0.Number * combinedConversionConstant / value1.Number, newUnits)
                        Case OperatorTypeEnum.PowerOf : GeneralValue.SetNumberAndUnits(returnValue, value0.Number ^ (value1.Number * combinedConversionConstant), newUnits)
                    End Select
                Case OperatorTypeEnum.Equals, OperatorTypeEnum.GreaterThan, OperatorTypeEnum.GreaterThanOrEqual, OperatorTypeEnum.LessThan,
                     OperatorTypeEnum.LessThanOrEqual, OperatorTypeEnum.NotEqual, OperatorTypeEnum.EqualsApprox
                    ' Comparisons yield a Boolean by operand type; Booleans allow only Equals and
                    ' NotEqual, dates and numbers all ordering tests.
                    Select Case value0.ValueType
                        Case ValueTypeEnum.Boolean
                            Select Case ot
                                Case OperatorTypeEnum.Equals : returnValue.Boolean = value0.Boolean = value1.Boolean
                                Case OperatorTypeEnum.NotEqual : returnValue.Boolean = value0.Boolean <> value1.Boolean
                                Case Else
                                    errorMessage = "Operator '" & ot.ToString & "' is not valid for boolean values."
                                    Return False
                            End Select
                        Case ValueTypeEnum.Date
                            Select Case ot
                                Case OperatorTypeEnum.Equals : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) = 0
                                Case OperatorTypeEnum.GreaterThan : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) > 0
                                Case OperatorTypeEnum.GreaterThanOrEqual : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) >= 0
                                Case OperatorTypeEnum.LessThan : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) < 0
                                Case OperatorTypeEnum.LessThanOrEqual : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) <= 0
                                Case OperatorTypeEnum.NotEqual : returnValue.Boolean = Date.Compare(value0.Date, value1.Date) <> 0
                                Case Else
                                    errorMessage = "Operator '" & ot.ToString & "' is not valid for date values."
                                    Return False
                            End Select
                        Case ValueTypeEnum.Number
                            Select Case ot
                                Case OperatorTypeEnum.GreaterThan : returnValue.Boolean = value0.Number > value1.Number * combinedConversionConstant
                                Case OperatorTypeEnum.GreaterThanOrEqual : returnValue.Boolean = value0.Number >= value1.Number * combinedConversionConstant
                                Case OperatorTypeEnum.LessThan : returnValue.Boolean = value0.Number < value1.Number * combinedConversionConstant
                                Case OperatorTypeEnum.LessThanOrEqual : returnValue.Boolean = value0.Number <= value1.Number * combinedConversionConstant
                                Case OperatorTypeEnum.Equals
                                    ' Equality for numbers is relative: the difference is divided
                                    ' by value0, or by value1 when value0 is zero, and must stay
                                    ' under 0.000001. Comparing 1000000 with 1000000.5 gives 0.5 /
                                    ' 1000000 = 0.0000005, so they count as equal.
                                    If value0.Number = 0 Then
                                        If value1.Number = 0 Then
                                            returnValue.Boolean = True
                                        Else
                                            returnValue.Boolean = Math.Abs((value0.Number - value1.Number * combinedConversionConstant) / value1.Number) < 0.000001
                                        End If
                                    Else
                                        returnValue.Boolean = Math.Abs((value0.Number - value1.Number * combinedConversionConstant) / value0.Number) < 0.000001
                                    End If
                                Case OperatorTypeEnum.NotEqual
                                    If value0.Number = 0 Then
                                        If value1.Number = 0 Then
                                            returnValue.Boolean = False
                                        Else
                                            returnValue.Boolean = Math.Abs((value0.Number - value1.Number * combinedConversionConstant) / value1.Number) > 0.000001
                                        End If
                                    Else
                                        returnValue.Boolean = Math.Abs((value0.Number - value1.Number * combinedConversionConstant) / value0.Number) > 0.000001
                                    End If
                                Case Else
                                    errorMessage = "Operator type '" & ot.ToString & "' is not valid for numbers."
                                    Return False
                            End Select
                        Case ValueTypeEnum.Text
                            Select Case ot
                                ' Text comparisons use Visual Basic string operators, whose
                                ' ordering follows the project's Option Compare setting;
                                ' EqualsApprox uses Like, so value1 acts as a pattern with ?, *, #
                                ' and bracket lists.
                                Case OperatorTypeEnum.GreaterThan : returnValue.Boolean = value0.Text > value1.Text
                                Case OperatorTypeEnum.GreaterThanOrEqual : returnValue.Boolean = value0.Text >= value1.Text
                                Case OperatorTypeEnum.LessThan : returnValue.Boolean = value0.Text < value1.Text
                                Case OperatorTypeEnum.LessThanOrEqual : returnValue.Boolean = value0.Text <= value1.Text
                                Case OperatorTypeEnum.Equals : returnValue.Boolean = value0.Text = value1.Text
                                Case OperatorTypeEnum.NotEqual : returnValue.Boolean = value0.Text <> value1.Text
                                Case OperatorTypeEnum.EqualsApprox : returnValue.Boolean = value0.Text Like value1.Text
                                Case Else
                                    errorMessage = "Operator type '" & ot.ToString & "' not operable."
                            End Select
                    End Select
                ' Both operands are already evaluated, so the non-short-circuit And and Or simply
                ' combine the two flags.
                Case OperatorTypeEnum.And, OperatorTypeEnum.Or
                    If value0.ValueType <> ValueTypeEnum.Boolean OrElse value1.ValueType <> ValueTypeEnum.Boolean Then
                        errorMessage = "Operator type '" & ot.ToString & "' only valid for booleans."
                        Return False
                    End If
                    If ot = OperatorTypeEnum.And Then
                        returnValue.Boolean = value0.Boolean And value1.Boolean
                    Else
                        returnValue.Boolean = value0.Boolean Or value1.Boolean
                    End If
            End Select
            Return True
        End Function
        ''' <summary>
        ''' Applies the operator element by element. Two arrays must have the same bounds; a
        ''' scalar, or a 1 x 1 array, is paired with every element of the other array.
        ''' </summary>
        Private Shared Function OperateOnArrays(value0 As GeneralValue, ot As OperatorTypeEnum, value1 As GeneralValue,
                                                ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' The operand that is an array with more than one element sets the shape; a scalar or
            ' a 1 x 1 array is paired with every element of the other.
            Dim shape As GeneralValue = value0
            If value0.lArray Is Nothing OrElse value0.lArray.Length = 1 Then shape = value1
            ' Only two multi-element arrays are checked, and their row and column bounds must both
            ' match.
            If value1.lArray IsNot Nothing AndAlso value1.lArray.Length > 1 AndAlso shape IsNot value1 AndAlso
               (value0.ArrayRowBound <> value1.ArrayRowBound OrElse value0.ArrayColumnBound <> value1.ArrayColumnBound) Then
                errorMessage = "Arrays must have the same dimensions for operator '" & ot.ToString & "'."
                Return False
            End If
            ' One result element per shape position; [1,2;3,4] plus 10 yields [11,12;13,14].
            Dim result(shape.ArrayRowBound, shape.ArrayColumnBound) As GeneralValue
            For i As Integer = 0 To shape.ArrayRowBound
                For j As Integer = 0 To shape.ArrayColumnBound
                    result(i, j) = New GeneralValue
                    ' Each pair goes through Operate into a fresh element, so mixed element types
                    ' follow the scalar rules; the first failure returns at once and leaves
                    ' returnValue untouched.
                    If Not Operate(GetArrayOperand(value0, i, j), ot, GetArrayOperand(value1, i, j), result(i, j), errorMessage) Then Return False
                Next
            Next
            returnValue.Array = result
            Return True
        End Function

        ''' <summary>
        ''' Picks the operand for position (i,j): a scalar is returned as itself, a 1 x 1 array as
        ''' its only element, anything else as its element at (i,j).
        ''' </summary>
        Private Shared Function GetArrayOperand(value As GeneralValue, i As Integer, j As Integer) As GeneralValue
            If value.lArray Is Nothing Then Return value
            If value.lArray.Length = 1 Then Return value.lArray(0, 0)
            Return value.lArray(i, j)
        End Function

        ''' <summary>
        ''' Returns a general value from a general string.
        ''' </summary>
        Shared Function Parse(ByVal s As String) As GeneralValue
            ' Throwing form of TryParse for the ToStringIO format, with the failing text in the
            ' message.
            Dim value As GeneralValue = Nothing
            If GeneralValue.TryParse(s, value) Then Return value
            Throw New Exception("Couldn't parse value '" & s & "'.")
        End Function

        ''' <summary>
        ''' Rounds a number, keeping its units. Without wholeNumber, rounding is the count of digits
        ''' after the decimal point (0 to 15); with it, rounding is the step the number is rounded
        ''' to a multiple of, e.g. 5 gives 10, 15, 20.
        ''' </summary>
        Shared Function Round(value As GeneralValue, rounding As Double, wholeNumber As Boolean, roundingType As RoundingTypeEnum,
                              ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            ' Rounding keeps the units. Without wholeNumber, 12.345 with rounding 2 scales by 100
            ' to 1234.5, rounds to 1235 and returns 12.35. With wholeNumber and step 5, 23 scales
            ' by 0.2 to 4.6, rounds to 5 and returns 25.
            If value.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Rounding is only valid for numbers."
                Return False
            End If
            Dim scale As Double
            If wholeNumber Then
                If rounding = 0 Then
                    errorMessage = "Rounding step must not be zero."
                    Return False
                End If
                ' A negative step behaves like its absolute value.
                scale = 1 / Math.Abs(rounding)
            ElseIf rounding < 0 OrElse rounding > 15 Then
                errorMessage = "Number of digits must be from 0 to 15."
                Return False
            Else
                ' The digit count itself goes through Math.Round, which rounds halves to even, so
                ' 2.5 digits become 2 and 2.6 become 3.
                scale = 10 ^ Math.Round(rounding)
            End If
            Dim x As Double = value.lNumber * scale
            Select Case roundingType
                Case RoundingTypeEnum.Up : x = Math.Ceiling(x)
                Case RoundingTypeEnum.Down : x = Math.Floor(x)
                ' Standard rounds halves away from zero, so 2.5 becomes 3 and -2.5 becomes -3.
                Case Else : x = Math.Round(x, MidpointRounding.AwayFromZero)
            End Select
            SetNumberAndUnits(returnValue, x / scale, value.lUnits)
            Return True
        End Function

        ''' <summary>
        ''' Shorthand that stores a plain number and removes any units held before.
        ''' </summary>
        Shared Sub SetNumberAndUnits(gv As GeneralValue, number As Double)
            SetNumberAndUnits(gv, number, Nothing)
        End Sub

        ''' <summary>
        ''' Sets number, units and type directly and resets the other fields, raising one Changed;
        ''' setting Number and then Units would raise two and pass through a state with stale units.
        ''' </summary>
        Shared Sub SetNumberAndUnits(gv As GeneralValue, number As Double, units As Units)
            gv.lNumber = number
            gv.lUnits = units
            gv.lValueType = ValueTypeEnum.Number
            gv.lArray = Nothing
            gv.lBoolean = Nothing
            gv.lDate = Nothing
            gv.dateFormat = Nothing
            gv.lText = ""
            gv.OnValueChanged(New EventArgs)
        End Sub

        Shared Sub SetUnits(gv As GeneralValue, units As Units)
            ' Numbers get the units through the Units setter; arrays pass them down recursively to
            ' every nested element; other types are left unchanged.
            If gv.lValueType = ValueTypeEnum.Number Then
                gv.Units = units
            ElseIf gv.lValueType = ValueTypeEnum.Array Then
                For i As Integer = 0 To gv.ArrayRowBound
                    For j As Integer = 0 To gv.ArrayColumnBound
                        GeneralValue.SetUnits(gv.lArray(i, j), units)
                    Next
                Next
            End If
        End Sub
        ''' <summary> Sets a value. </summary>
        Shared Sub SetValue(gv As GeneralValue, value As Object)
            ' Converts a .NET object into this value, clearing it for Nothing and for any type not
            ' matched below.
            If value Is Nothing Then GeneralValue.Clear(gv) : Exit Sub
            Dim t As Type = value.GetType, checkArray As System.Array
            Dim valueArray(,) As GeneralValue, n0 As Integer
            Dim newCheckArray As System.Array, n1 As Integer, n2 As Integer, valueArray2(,) As GeneralValue
            Dim valueMatrix As Matrix, c0 As Integer, c1 As Integer, valueMatrixArray(,) As GeneralValue
            Dim v As VectorBase, i As Integer, newVectorArray(,) As GeneralValue
            ' Types are matched exactly, so subclasses other than those listed, and arrays of
            ' other element types, fall through to Clear.
            If t Is GetType(GeneralValue) Then
                Assign(value, gv)
            ElseIf t Is GetType(Boolean) Then
                gv.Boolean = CType(value, Boolean)
            ElseIf t Is GetType(Date) Then
                gv.Date = CType(value, Date)
            ElseIf t Is GetType(Double) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Single) Then
                gv.Number = CType(value, Double)
            ElseIf t Is GetType(Double()) OrElse t Is GetType(Boolean()) OrElse t Is GetType(String()) Then
                checkArray = CType(value, System.Array)
                ' A one-element array collapses to its single element instead of a 1 x 1 array.
                If checkArray.Length = 1 Then
                    ' A one-element array collapses to its single element instead of a 1 x 1
                    ' array.
                    If t Is GetType(Double()) Then
                        GeneralValue.SetNumberAndUnits(gv, CType(checkArray(0), Double), Nothing)
                    Else
                        GeneralValue.SetValue(gv, checkArray(0))
                    End If
                    Exit Sub
                End If
                ' An n-element one-dimensional array becomes an n x 1 column.
                ReDim valueArray(checkArray.Length - 1, 0)
                For n0 = 0 To checkArray.Length - 1
                    valueArray(n0, 0) = GetNew(checkArray(n0))
                Next
                gv.Array = valueArray
            ElseIf t Is GetType(Double(,)) OrElse t Is GetType(Boolean(,)) OrElse t Is GetType(String(,)) Then
                newCheckArray = CType(value, System.Array)
                n1 = newCheckArray.GetUpperBound(0)
                n2 = newCheckArray.GetUpperBound(1)
                ' A two-dimensional array with one element likewise collapses to that element.
                If n1 = 0 AndAlso n2 = 0 Then
                    GeneralValue.SetValue(gv, newCheckArray(0, 0))
                    Exit Sub
                End If
                ReDim valueArray2(n1, n2)
                For row As Integer = 0 To n1
                    For col As Integer = 0 To n2
                        valueArray2(row, col) = GetNew(newCheckArray(row, col))
                    Next col
                Next row
                gv.Array = valueArray2
            ElseIf t Is GetType(String) Then
                gv.Text = CStr(value)
            ElseIf t Is GetType(Matrix) Then
                valueMatrix = CType(value, Matrix)
                c1 = valueMatrix.RowBound : c0 = valueMatrix.ColumnBound
                ' A 1 x 1 Matrix becomes a plain number; larger ones become arrays of unitless
                ' numbers.
                If c1 = 0 AndAlso c0 = 0 Then
                    GeneralValue.SetNumberAndUnits(gv, valueMatrix(0, 0), Nothing)
                    Exit Sub
                End If
                ReDim valueMatrixArray(c1, c0)
                For rows As Integer = 0 To c1
                    For columns As Integer = 0 To c0
                        valueMatrixArray(rows, columns) = GeneralValue.GetNew(valueMatrix(rows, columns))
                    Next
                Next
                gv.Array = valueMatrixArray
            ElseIf t Is GetType(VectorBase) OrElse t Is GetType(Vector2d) OrElse t Is GetType(Vector3d) Then
                v = CType(value, VectorBase)
                ' A vector with a single row becomes a plain number; longer ones become a column
                ' array.
                If v.RowBound = 0 Then GeneralValue.SetNumberAndUnits(gv, v(0), Nothing) : Exit Sub
                ReDim newVectorArray(v.RowBound, 0)
                For i = 0 To v.RowBound
                    newVectorArray(i, 0) = GeneralValue.GetNew(v(i))
                Next
                gv.Array = newVectorArray
            Else
                GeneralValue.Clear(gv)
            End If
        End Sub
        ''' <summary> Returns a string with information to recreate general value. Returns a string with information to recreate
        ''' the general value. </summary>
        Shared Function ToStringIO(gv As GeneralValue) As String
            ' Writes a text form that TryParse reads back: gvB then the flag, gvD then the file
            ' time, gvN then the number and optional units after a space, gvT around the text, gvA
            ' for arrays, and an empty string for None.
            Select Case gv.lValueType
                Case ValueTypeEnum.Array
                    Dim sb As New StringBuilder
                    ToStringIOArray(gv, sb)
                    Return sb.ToString
                Case ValueTypeEnum.Boolean
                    Return "gvB" & gv.lBoolean.ToString
                Case ValueTypeEnum.Date
                    ' Date.ToFileTime converts local time into a file-time count, and TryParse's
                    ' Date.FromFileTime converts it back into local time.
                    Return "gvD" & gv.lDate.ToFileTime.ToString
                Case ValueTypeEnum.None
                    Return ""
                Case ValueTypeEnum.Number
                    If gv.lUnits Is Nothing Then Return "gvN" & gv.lNumber.ToString Else Return "gvN" & gv.lNumber.ToString & " " & gv.lUnits.ToString
                Case ValueTypeEnum.Text
                    ' Line feeds are written as the literal vbLf so the text fits on one line; the
                    ' trailing gvT marks the text's end for TryParse when it sits inside an array.
                    Return "gvT" & gv.lText.Replace(vbLf, "vbLf") & "gvT"
                Case Else
                    Return ""
            End Select
        End Function

        Private Shared Sub ToStringIOArray(gv As GeneralValue, ByRef sb As StringBuilder)
            ' Elements use ToStringIO, and nested arrays recurse here, so a 2 x 2 of numbers 1 to
            ' 4 comes out as gvA[gvN1,gvN2;gvN3,gvN4].
            If gv.lValueType <> ValueTypeEnum.Array Then Throw New Exception("expects an array.")
            sb.Append("gvA[")
            Dim arrayValue As GeneralValue
            For row As Integer = 0 To gv.ArrayRowBound
                For column As Integer = 0 To gv.ArrayColumnBound
                    arrayValue = gv.lArray(row, column)
                    If arrayValue.lValueType = ValueTypeEnum.Array Then
                        ToStringIOArray(arrayValue, sb)
                    Else
                        sb.Append(GeneralValue.ToStringIO(arrayValue))
                    End If
                    If column < gv.ArrayColumnBound Then sb.Append(",")
                Next
                If row < gv.ArrayRowBound Then sb.Append(";")
            Next row
            sb.Append("]")
        End Sub

        Shared Function TryParse(ByVal s As String, ByRef retVal As GeneralValue) As Boolean
            ' Parses the ToStringIO format. retVal is always replaced with a new value, and an
            ' empty input gives an empty None value with success.
            s = s.Trim
            retVal = New GeneralValue
            If s = "" Then Return True
            ' Every non-empty form starts with a three-letter prefix, so anything shorter fails.
            If s.Length < 3 Then Return False
            If s.Substring(0, 3) = "gvA" Then
                Dim values As New List(Of GeneralValue)(New GeneralValue() {})
                Dim value As GeneralValue = Nothing
                Dim isEnd As Boolean
                Dim columnBound As Integer, columnIndex As Integer, rowBound As Integer
                ' Index 4 starts just past the gvA[ opening.
                Dim index As Integer = 4
                Dim firstChar As Integer, foundEnd As Boolean, nest As Integer, inString As Boolean
                Dim c As Char, sS As String
                Do While Not isEnd
                    'check string bounds
                    If index + 2 >= s.Length Then Return False
                    'get character
                    sS = s.Substring(index, 3)
                    ' The next three characters decide the element kind: text, nested array, or
                    ' any other scalar.
                    If sS = "gvT" Then
                        'text value begin
                        foundEnd = False : index += 3 : firstChar = index
                        ' Text runs to the next gvT marker, then is stored with vbLf turned back
                        ' into line feeds; an element with no characters between the markers
                        ' becomes empty text.
                        Do While Not foundEnd
                            'check string bounds
                            If index + 2 >= s.Length Then Return False
                            If s.Substring(index, 3) = "gvT" Then
                                value = New GeneralValue
                                If index = firstChar Then
                                    value.Text = ""
                                Else
                                    value.Text = s.Substring(firstChar, index - firstChar).Replace("vbLf", vbLf)
                                End If
                                values.Add(value, False)
                                foundEnd = True
                            Else
                                index += 1
                            End If
                        Loop
                        ' Steps past the closing gvT to the separator that follows.
                        index += 3
                    ElseIf sS = "gvA" Then
                        'nested array begin
                        foundEnd = False : inString = False : firstChar = index : index += 4 : nest = 1
                        ' Brackets are counted to find the matching close of the nested array,
                        ' ignoring any that fall between gvT markers.
                        Do While Not foundEnd
                            If index >= s.Length Then Return False
                            If index + 2 < s.Length AndAlso s.Substring(index, 3) = "gvT" Then
                                inString = Not inString
                                ' Skipping two here plus the general step of one below moves past
                                ' the whole marker.
                                index += 2
                            ElseIf Not inString Then
                                Select Case s.Chars(index)
                                    Case "["c
                                        nest += 1
                                    Case "]"c
                                        nest -= 1
                                        If nest = 0 Then foundEnd = True
                                End Select
                            End If
                            If Not foundEnd Then index += 1
                        Loop
                        If nest <> 0 Then Return False
                        ' A nested array with nothing between its brackets, gvA[], is rejected.
                        If index - firstChar + 1 = 5 Then Return False
                        ' The whole nested text, prefix and brackets included, is parsed
                        ' recursively.
                        If Not GeneralValue.TryParse(s.Substring(firstChar, index - firstChar + 1), value) Then Return False
                        values.Add(value, False)
                        index += 1
                    Else
                        'other value begin
                        foundEnd = False : inString = False : firstChar = index : index += 3
                        ' A scalar element runs up to the first ], comma or semicolon.
                        Do While Not foundEnd
                            'check the bounds
                            If index >= s.Length Then Return False
                            c = s.Chars(index)
                            Select Case c
                                Case "]"c, ","c, ";"c
                                    foundEnd = True : Continue Do
                            End Select
                            index += 1
                        Loop
                        ' A prefix with nothing after it, such as gvN followed by a comma, is
                        ' rejected.
                        If index - firstChar = 3 Then Return False
                        If Not GeneralValue.TryParse(s.Substring(firstChar, index - firstChar), value) Then Return False
                        values.Add(value, False)
                    End If
                    foundEnd = False
                    ' Scans to the separator after the element: ] ends the array, a comma counts a
                    ' column in the first row or advances the column index in later rows, and a
                    ' semicolon starts a new row.
                    Do While Not foundEnd
                        c = s.Chars(index)
                        Select Case c
                            Case "]"c : isEnd = True : foundEnd = True
                            Case ","c
                                If rowBound = 0 Then columnBound += 1 Else columnIndex += 1
                                foundEnd = True
                            Case ";"c
                                ' At the end of the second row its column count must match the
                                ' first row's.
                                If rowBound = 1 AndAlso columnBound <> columnIndex Then Return False
                                columnIndex = 0 : rowBound += 1 : foundEnd = True
                            Case Else
                                index += 1
                        End Select
                    Loop
                    'go to next comma
                    index += 1
                Loop
                ' Elements were collected in reading order, so they are laid out row by row;
                ' gvA[gvN1,gvN2;gvN3,gvN4] gives bounds 1 and 1 holding 1, 2, 3 and 4.
                Dim value0(rowBound, columnBound) As GeneralValue
                Dim n As Integer = 0
                For rows As Integer = 0 To rowBound
                    For columns As Integer = 0 To columnBound
                        value0(rows, columns) = values(n)
                        n += 1
                    Next
                Next
                retVal.Array = value0
            ElseIf s.Substring(0, 3) = "gvB" Then
                Dim b As Boolean
                ' Boolean.TryParse accepts True or False in any letter case, matching what
                ' Boolean.ToString writes.
                If Boolean.TryParse(s.Substring(3), b) Then
                    retVal.Boolean = b
                Else
                    Return False
                End If
            ElseIf s.Substring(0, 3) = "gvD" Then
                Dim l As Long
                If Long.TryParse(s.Substring(3), l) Then
                    retVal.Date = Date.FromFileTime(l)
                Else
                    Return False
                End If
            ElseIf s.Substring(0, 3) = "gvN" Then
                Dim d As Double
                Dim u As Units = Nothing
                ' Units.TryParse reads the number and optional units together, mirroring how
                ' ToStringIO joins them with a space.
                If Units.TryParse(s.Substring(3), d, u) Then
                    GeneralValue.SetNumberAndUnits(retVal, d, u)
                Else
                    Return False
                End If
            ElseIf s.Substring(0, 3) = "gvT" Then
                ' Drops the three-character markers at both ends and turns each vbLf back into a
                ' line feed.
                retVal.Text = s.Substring(3, s.Length - 6).Replace("vbLf", vbLf)
            End If
            Return True
        End Function

        ' common ----------------------------------------------------------------------------'
        Public Class GeneralValueComparer
            Implements IComparer(Of GeneralValue)
            ''' <summary>
            ''' Sort order flag: ascending uses CompareTo as is; descending swaps the two arguments
            ''' instead of negating the result.
            ''' </summary>
            Dim ascending As Boolean
            Function Compare(x As MathExpressions.GeneralValue, y As MathExpressions.GeneralValue) As Integer Implements IComparer(Of MathExpressions.GeneralValue).Compare
                If Me.ascending Then
                    Return x.CompareTo(y)
                Else
                    Return y.CompareTo(x)
                End If
            End Function
            Sub New(ascending As Boolean)
                Me.ascending = ascending
            End Sub
        End Class

        ''' <summary> Indicates how a number is rounded. </summary>
        Enum RoundingTypeEnum
            ''' <summary>
            ''' Standard rounds halves away from zero; Up and Down apply Math.Ceiling and Math.Floor
            ''' to the scaled number, so for negatives Up moves toward zero and Down away from it.
            ''' </summary>
            Standard
            Up
            Down
        End Enum
        ' common ----------------------------------------------------------------------------'
    End Class
End Namespace
