' Evaluates function calls found in parsed math expressions and turns range arguments into arrays
' for functions that need them. Evaluate reads the call's FunctionMetadata and picks a handler.
' Subexpression and custom functions receive the call node with its arguments still unevaluated.
' All other functions first evaluate their arguments left to right into a list, which then goes to
' a defining expression, the general-value handler or the primitive handler. An implied negative
' sign is applied to the result last. Every method reports failure by returning False and putting
' the reason in errorMessage.
Namespace MathExpressions
Partial Public Class FunctionManager
    ''' <summary>
    ''' Shared by every caller, so GetFunctionList, GetHelpProvider, IsSymbolFunction and the
    ''' FunctionCollection property all read the same instance.
    ''' </summary>
    Private Shared lFunctionCollection As New FunctionMetadata.FunctionMetadataCollection

    Friend Shared ReadOnly Property FunctionCollection() As FunctionMetadata.FunctionMetadataCollection
        Get
            Return lFunctionCollection
        End Get
    End Property

    ''' <summary>
    ''' Fills returnValue through the handler chosen by the metadata's FunctionType and returns
    ''' False as soon as any step fails. When that happens errorMessage holds the failing step's
    ''' text.
    ''' </summary>
    Friend Shared Function Evaluate(ByVal sxf As SubexpressionFunction, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
        Dim sxArgs As ReadOnlyList(Of SubexpressionOperand)

        'Get Function Arguments
        sxArgs = sxf.FunctionArgs

        With sxf.FunctionMetadata

            ' Subexpression functions get the whole node rather than evaluated values, so their
            ' handler decides how and whether each argument is evaluated.
            If .FunctionType = FunctionTypeEnum.Subexpression Then
                If Not FunctionsSubexpression.Evaluate(sxf, returnValue, errorMessage) Then
                    Return False
                End If

            ' Custom functions return straight from their overload list's handler, so nothing
            ' after this branch runs for them.
            ElseIf .FunctionType = FunctionTypeEnum.Custom Then
                Return .OverloadList.FunctionManagerCustom.Evaluate(sxf, returnValue, errorMessage)

            Else

                'Create placeholders
                Dim [paramArray] As New List(Of GeneralValue)(New GeneralValue() {})

                'Cycle through our function arguments 
                For Each sxo As SubexpressionOperand In sxArgs
                    ' A fresh GeneralValue is created for each argument so that every list entry
                    ' is a separate object.
                    Dim operandValue As New GeneralValue

                    'Evaluate the operand
                    If Not sxo.Evaluate(operandValue, errorMessage) Then
                        Return False
                    End If

                    'Add our return value to our array
                    [paramArray].Add(operandValue, False)


                Next

                ' Only DefinedByExpression and GeneralValue are matched by name; every other type
                ' that reaches this point goes to the primitive handler.
                Select Case .FunctionType
                    Case FunctionTypeEnum.DefinedByExpression
                        If Not .DefiningExpression.Evaluate([paramArray], returnValue, errorMessage) Then
                            Return False
                        End If

                    Case FunctionTypeEnum.GeneralValue

                        If Not FunctionsGeneralValue.Evaluate(sxf.FunctionMetadata, [paramArray], returnValue, errorMessage) Then
                            Return False
                        End If

                    Case Else
                        If Not FunctionsPrimative.Evaluate(sxf.FunctionMetadata, [paramArray], returnValue, errorMessage) Then
                            Return False
                        End If
                End Select
            End If
        End With

        ' A leading minus on the call is applied after evaluation. For example, a function
        ' returning the number 3 yields -3, and one returning True yields False. Any other value
        ' type fails with a message.
        If sxf.ImpliedNegative Then
            If returnValue.ValueType = ValueTypeEnum.Number Then
                returnValue.Number *= -1
            ElseIf returnValue.ValueType = ValueTypeEnum.Boolean Then
                returnValue.Boolean = Not returnValue.Boolean
            Else
                errorMessage = "Negative sign can only apply to a number or a Boolean."
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Names are sorted with Array.Sort before output, so the text is in sorted order no matter how
    ''' the collection stores its keys. Each overload under a name adds one plain-text description
    ''' line after the "Function List" header.
    ''' </summary>
    Public Shared Function GetFunctionList() As String
        Dim strName As String
        Dim s As String = "Function List" & vbLf
        Dim fol As FunctionMetadata.FunctionOverloadList
        Dim fm As FunctionMetadata

        Dim names() As String = lFunctionCollection.GetKeys
        System.Array.Sort(names)
        For Each strName In names
            fol = lFunctionCollection.Item(strName)
            For Each fm In fol
                s += fm.GetDescriptionPlainText & vbLf
            Next
        Next
        Return s
    End Function

    ''' <summary>
    ''' The shared collection is returned as the help provider itself, so help reflects whatever the
    ''' collection holds at call time.
    ''' </summary>
    Public Shared Function GetHelpProvider() As IHelpProvider
        Return lFunctionCollection
    End Function

    ''' <summary>
    ''' Accepts an array with a single row or a single column and returns its numbers converted to
    ''' one set of units. The first element's units become retUnits, and each later element must be
    ''' convertible to them. If the first element has no units, later numbers are copied as they are
    ''' once CanConvert passes.
    ''' </summary>
    Public Shared Function GetNumberArray(ByVal rangeVariable As SubexpressionOperand, ByRef errorMessage As String, ByRef retValues() As Double, ByRef retUnits As Units) As Boolean
        'This takes the subexpression coresponding to the range and converts it to an set number count
        Dim gv As New GeneralValue
        ' The operand's own error text is kept and given a prefix, so the caller sees both what
        ' failed and why.
        If rangeVariable.Evaluate(gv, errorMessage) = False Then
            errorMessage = "Range argument could not be evaluated: " & errorMessage
            Return False
        End If
        'Some variable is defined
        If gv.ValueType <> ValueTypeEnum.Array Then
            errorMessage = "Second argument must be an array defining the range variable."
            Return False
        End If
        ' Only arrays where both bounds exceed zero are rejected. A 1x1 array has both bounds at
        ' zero and is read through the column-0 branch below.
        If gv.ArrayColumnBound > 0 AndAlso gv.ArrayRowBound > 0 Then
            errorMessage = "Second argument must be be one row or one column."
            Return False
        End If

        Dim v As GeneralValue
        Dim c, i As Integer
        ' Bounds are the highest index, so a one-row array with ArrayColumnBound 3 gives ReDim
        ' retValues(3), which has four elements, read as gv(0,0) through gv(0,3).
        If gv.ArrayColumnBound > 0 Then
            ReDim retValues(gv.ArrayColumnBound)
            For c = 0 To retValues.Length - 1
                v = gv(0, c)
                If v.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Range argument must be numeric."
                    Return False
                End If
                ' The first element sets the target units; every later element is checked and
                ' converted against them.
                If c = 0 Then
                    retUnits = v.Units
                    retValues(c) = v.Number
                Else
                    If Units.CanConvert(v.Units, retUnits) = False Then
                        errorMessage = "Range arguments must have compatible units ."
                        Return False
                    End If
                    If retUnits Is Nothing Then
                        retValues(c) = v.Number
                    Else
                        retValues(c) = Units.Convert(v.Number, v.Units, retUnits)
                    End If
                End If
            Next
        Else
            ' This branch covers single-column arrays and the 1x1 case, reading down column 0.
            ReDim retValues(gv.ArrayRowBound)
            For i = 0 To retValues.Length - 1
                v = gv(i, 0)
                If v.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Range argument must be numeric."
                    Return False
                End If
                If i = 0 Then
                    retUnits = v.Units
                    retValues(i) = v.Number
                Else
                    If Units.CanConvert(v.Units, retUnits) = False Then
                        errorMessage = "Range arguments must have compatible units ."
                        Return False
                    End If
                    If retUnits Is Nothing Then
                        retValues(i) = v.Number
                    Else
                        retValues(i) = Units.Convert(v.Number, v.Units, retUnits)
                    End If
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a number sequence from first, last and an optional increment, all expressed in one
    ''' set of units, and delegates the stepping to Math1.GetNumberRange. Each operand is evaluated
    ''' and must be a number before any unit handling starts.
    ''' </summary>
    Public Shared Function GetNumberArray(ByVal sxFirstNumber As SubexpressionOperand, ByVal sxLastNumber As SubexpressionOperand, ByVal sxIncrement As SubexpressionOperand, ByRef errorMessage As String, ByRef retValues() As Double, ByRef retUnits As Units) As Boolean
        Dim firstValue As Double
        Dim lastValue As Double
        Dim increment As Double

        'First
        Dim gvFirst As New GeneralValue
        If sxFirstNumber.Evaluate(gvFirst, errorMessage) = False Then
            errorMessage = "First value in range could not be evaluated: " & errorMessage
            Return False
        End If
        If gvFirst.ValueType <> ValueTypeEnum.Number Then
            errorMessage = "First value in range not a number."
            Return False
        End If

        'Last
        Dim gvLast As New GeneralValue
        If sxLastNumber.Evaluate(gvLast, errorMessage) = False Then
            errorMessage = "Last number in range could not be evaluated: " & errorMessage
            Return False
        End If
        If gvLast.ValueType <> ValueTypeEnum.Number Then
            errorMessage = "Last value in range not a number."
            Return False
        End If

        'Increment
        Dim gvIncrement As New GeneralValue
        ' An omitted increment defaults to a value built from 1.
        If sxIncrement Is Nothing Then
            gvIncrement = GeneralValue.GetNew(1)
        Else
            If sxIncrement.Evaluate(gvIncrement, errorMessage) = False Then
                errorMessage = "Increment could not be evaluated: " & errorMessage
                Return False
            End If
            If gvIncrement.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Increment not a number."
                Return False
            End If
        End If

        'This takes the subexpression coresponding to the range and converts it to an set number count
        If gvFirst.Units Is Nothing Then
            ' The target units come from the first value if it has any, otherwise from the last
            ' value, otherwise from the increment. This lets "0 to 5 m" take metres from the last
            ' value.
            If gvLast.Units Is Nothing Then
                retUnits = gvIncrement.Units
            Else
                retUnits = gvLast.Units
            End If
        Else
            retUnits = gvFirst.Units
        End If
        ' Compatibility is checked only against the first value's units, for the last value and
        ' the increment in turn. All failures share one message.
        If Units.CanConvert(gvFirst.Units, gvLast.Units) = False Then
            errorMessage = "Range arguments must have compatible units ."
            Return False
        End If
        If Units.CanConvert(gvFirst.Units, gvIncrement.Units) = False Then
            errorMessage = "Range arguments must have compatible units ."
            Return False
        End If
        ' TryConvert writes each converted number into the local that is passed to GetNumberRange,
        ' so all three values reach it in retUnits.
        If Units.TryConvert(gvFirst.Number, gvFirst.Units, retUnits, firstValue) = False Then
            errorMessage = "Range arguments must have compatible units ."
            Return False
        End If
        If Units.TryConvert(gvLast.Number, gvLast.Units, retUnits, lastValue) = False Then
            errorMessage = "Range arguments must have compatible units ."
            Return False
        End If
        If Units.TryConvert(gvIncrement.Number, gvIncrement.Units, retUnits, increment) = False Then
            errorMessage = "Range arguments must have compatible units ."
            Return False
        End If

        'Get our values
        retValues = Math1.GetNumberRange(firstValue, lastValue, increment)

        Return True
    End Function

    ''' <summary>
    ''' Applies the same one-row-or-one-column rule and bound handling as the first GetNumberArray.
    ''' Elements are copied as they are, with no checks on type or units, so they may be of any
    ''' value type.
    ''' </summary>
    Public Shared Function GetValueArray(ByVal rangeVariable As SubexpressionOperand, ByRef errorMessage As String, ByRef retValues() As GeneralValue) As Boolean
        'This takes the subexpression coresponding to the range and converts it to an set number count
        Dim gv As New GeneralValue
        If rangeVariable.Evaluate(gv, errorMessage) = False Then
            errorMessage = "Range argument could not be evaluated: " & errorMessage
            Return False
        End If
        'Some variable is defined
        If gv.ValueType <> ValueTypeEnum.Array Then
            errorMessage = "Second argument must be an array defining the range variable."
            Return False
        End If
        If gv.ArrayColumnBound > 0 AndAlso gv.ArrayRowBound > 0 Then
            errorMessage = "Second argument must be be one row or one column."
            Return False
        End If

        Dim c, i As Integer
        If gv.ArrayColumnBound > 0 Then
            ReDim retValues(gv.ArrayColumnBound)
            For c = 0 To retValues.Length - 1
                retValues(c) = gv(0, c)
            Next
        Else
            ReDim retValues(gv.ArrayRowBound)
            For i = 0 To retValues.Length - 1
                retValues(i) = gv(i, 0)
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reports only whether the name is a key in the shared collection; overloads and argument
    ''' counts are not considered.
    ''' </summary>
    Public Shared Function IsSymbolFunction(s As String) As Boolean
        Return FunctionCollection.ContainsKey(s)
    End Function

    ''' <summary>
    ''' Maps a type name given as text to its Type. Array types use a "[]" suffix, and "Integer" and
    ''' "Int32" both map to Int32. Any name not listed returns Nothing, so callers must check for
    ''' Nothing.
    ''' </summary>
    Friend Shared Function ParseType(ByVal typeName As String) As Type
        Select Case typeName
            Case "Boolean"
                Return GetType(Boolean)
            Case "Double"
                Return GetType(Double)
            Case "FunctionsGeneralValue"
                Return GetType(FunctionsGeneralValue)
            Case "FunctionsPrimative"
                Return GetType(FunctionsPrimative)
            Case "FunctionsSubexpression"
                Return GetType(FunctionsSubexpression)
            Case "GeneralValue"
                Return GetType(GeneralValue)
            Case "Int16"
                Return GetType(Int16)
            Case "Integer", "Int32"
                Return GetType(Int32)
            Case "Math"
                Return GetType(Math)
            Case "Math1"
                Return GetType(Math1)
            Case "String"
                Return GetType(String)
            Case "SubexpressionAtom"
                Return GetType(SubexpressionAtom)
            Case "SubexpressionOperand"
                Return GetType(SubexpressionOperand)
            Case "Boolean[]"
                Return GetType(Boolean())
            Case "Double[]"
                Return GetType(Double())
            Case "GeneralValue[]"
                Return GetType(GeneralValue())
            Case "Int16[]"
                Return GetType(Int16())
            Case "Integer[]", "Int32[]"
                Return GetType(Int32())
            Case "String[]"
                Return GetType(String())
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Argument validation is handed off only for subexpression and custom functions. reparseOnEval
    ''' and localVariables are passed ByRef so those handlers can set them for the caller.
    ''' </summary>
    Friend Shared Function ValidateArgs(ByVal fm As FunctionMetadata,
    ByVal sxf As SubexpressionFunction,
    ByRef reparseOnEval As Boolean,
    ByRef localVariables As List(Of Atom),
    ByRef errorMessage As String
    ) As Boolean
        ' Only the subexpression handler receives reparseOnEval; the custom handler gets
        ' localVariables and errorMessage only.
        If fm.FunctionType = FunctionTypeEnum.Subexpression Then
            Return FunctionsSubexpression.ValidateArgs(sxf, reparseOnEval, localVariables, errorMessage)
        ElseIf fm.FunctionType = FunctionTypeEnum.Custom Then
            Return fm.OverloadList.FunctionManagerCustom.ValidateArgs(sxf, localVariables, errorMessage)
        End If
    End Function

    Partial Private Class FunctionsGeneralValue

    End Class
End Class
End Namespace
