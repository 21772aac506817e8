' Maps a named expression function and its already-evaluated GeneralValue arguments onto the
' helper that computes it, and implements the three Angle helpers that measure vector angles.
' Evaluate picks the helper by the metadata's method name and, for most names, by the argument
' count, so one name can reach several overloads. The helpers called here share one contract: each
' writes its result into the caller's returnValue, puts a bare reason into errorMessage on
' failure, and returns True or False. Evaluate then adds the user-facing function name to any
' failure message, so the helpers never need to know which name invoked them.
Namespace MathExpressions
    Partial Public Class FunctionManager
        Partial Private Class FunctionsGeneralValue

            ''' <summary>
            ''' Returns the chosen helper's success flag, and returnValue is meaningful only when it
            ''' is True. The dispatch key is fm.MethodName, while fm.FunctionName appears only in
            ''' messages, so a user-facing name can map to a differently named method.
            ''' </summary>
            Friend Shared Function Evaluate(fm As FunctionMetadata, gvArgs As List(Of GeneralValue), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

                ' Records whether some branch accepted both the name and the argument count. It
                ' stays False for an unknown name or an unsupported count, and that selects the
                ' 'not found' message at the end.
                Dim validFunction As Boolean
                ' Starts False, so a name whose arity matches no branch returns False without any
                ' helper being called.
                Dim success As Boolean

                ' Each Case either calls one helper with the arguments in order, padding optional
                ' ones with Nothing, or leaves validFunction False so the call is treated as an
                ' unsupported signature.
                Select Case fm.MethodName
                    Case "Angle"
                        ' These are separate If blocks rather than ElseIf, but the counts are
                        ' mutually exclusive, so at most one runs. A count of 0 or 4 leaves
                        ' validFunction False.
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            success = Angle(gvArgs(0), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Angle(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            ' Three arguments route to the 2d-only overload, whose third argument
                            ' must be a Boolean flag.
                            success = Angle(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "AreaBtwn"
                        If gvArgs.Count = 4 Then
                            validFunction = True
                            ' The four-argument form passes Nothing for the two trailing inputs,
                            ' so AreaBtwn always receives the same six-value shape and sees
                            ' Nothing where the user supplied nothing.
                            success = AreaBtwn(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), Nothing, Nothing, returnValue, errorMessage)
                        ElseIf gvArgs.Count = 6 Then
                            validFunction = True
                            success = AreaBtwn(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), gvArgs(4), gvArgs(5), returnValue, errorMessage)
                        End If
                    Case "Avg"
                        ' The whole argument list is handed over as an array, so no count check is
                        ' made here and any number of arguments reaches Avg.
                        validFunction = True
                        success = Avg(gvArgs.ToArray, returnValue, errorMessage)
                    Case "BarArea"
                        ' Single-argument cases like this read only gvArgs(0) without testing the
                        ' count, so any extra arguments are ignored.
                        validFunction = True
                        success = BarArea(gvArgs(0), returnValue, errorMessage)
                    Case "BarDia"
                        validFunction = True
                        success = BarDia(gvArgs(0), returnValue, errorMessage)
                    Case "ClosestPoint"
                        validFunction = True
                        success = ClosestPoint(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "Contains"
                        validFunction = True
                        success = Contains(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "Cross"
                        validFunction = True
                        success = Cross(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "DCR"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            ' The optional second argument is passed as Nothing when omitted,
                            ' which keeps DCR to a single two-parameter signature.
                            success = DCR(gvArgs(0), Nothing, returnValue, errorMessage)
                        ElseIf gvArgs.Count = 2 Then
                            validFunction = True
                            success = DCR(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "Determinant"
                        validFunction = True
                        success = Determinant(gvArgs(0), returnValue, errorMessage)
                    Case "Distance"
                        validFunction = True
                        success = Distance(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "Dot"
                        validFunction = True
                        success = Dot(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "EigenValues"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            ' EigenValues is accepted only with exactly one argument; any other
                            ' count falls through to the 'not found' message.
                            success = EigenValues(gvArgs(0), returnValue, errorMessage)
                        End If
                    Case "FileSize"
                        validFunction = True
                        success = FileSize(gvArgs(0), returnValue, errorMessage)
                    Case "FitLogNorm"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            ' FitLogNorm, and FitNorm below, reach two different overloads. With
                            ' one or two arguments the missing ones are padded with Nothing, and
                            ' with three or four every argument is passed. The padding keeps the
                            ' user's second argument in the second slot, e.g. FitNorm(data, x)
                            ' becomes FitNorm(data, x, Nothing, Nothing).
                            success = FitLogNorm(gvArgs(0), Nothing, Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = FitLogNorm(gvArgs(0), gvArgs(1), Nothing, Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = FitLogNorm(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 4 Then
                            validFunction = True
                            success = FitLogNorm(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "FitNorm"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            success = FitNorm(gvArgs(0), Nothing, Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = FitNorm(gvArgs(0), gvArgs(1), Nothing, Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = FitNorm(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 4 Then
                            validFunction = True
                            success = FitNorm(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "FitPoly"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            ' FitPoly and FitSin share FitX, and the FitTypeEnum value passed
                            ' first is the only thing that distinguishes the two functions.
                            success = FitX(FitTypeEnum.Polynomial, gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 4 Then
                            validFunction = True
                            success = FitX(FitTypeEnum.Polynomial, gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "FitSin"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = FitX(FitTypeEnum.Sinusoidal, gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 4 Then
                            validFunction = True
                            success = FitX(FitTypeEnum.Sinusoidal, gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "Format"
                        validFunction = True
                        success = Format(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                    Case "Geomean"
                        validFunction = True
                        ' Like Avg, Geomean receives the entire argument list as one array,
                        ' whatever its length.
                        success = Geomean(gvArgs.ToArray, returnValue, errorMessage)
                    Case "Identity"
                        validFunction = True
                        success = Identity(gvArgs(0), returnValue, errorMessage)
                    Case "Interp"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = Interp(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        ElseIf gvArgs.Count = 4 Then
                            validFunction = True
                            success = Interp(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "InterpVector"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = InterpVector(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "InterpArc"
                        If gvArgs.Count = 5 Then
                            validFunction = True
                            success = InterpArc(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), gvArgs(4), returnValue, errorMessage)
                        End If
                    Case "Left"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            ' Inside this class the unqualified Left, Right, Len, Format, Round,
                            ' Split and Regex bind to this class's own GeneralValue helpers,
                            ' because members of the containing type are found before imported
                            ' library functions with the same names.
                            success = Left(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "Len"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            success = Len(gvArgs(0), returnValue, errorMessage)
                        End If
                    Case "LogNormCDF"
                        If gvArgs.Count = 2 Then
                            ' In the two-argument form, the first argument carries lnMean and
                            ' lnSigma together and the second is the point to evaluate.
                            Dim v As GeneralValue = gvArgs(0)
                            ' Every rejection sets validFunction True, so the message gets the
                            ' function-name prefix rather than the 'not found' wording. Exit
                            ' Select jumps straight to that final handling.
                            If v.ValueType <> ValueTypeEnum.Array Then
                                errorMessage = "expects first argument to be an array containing the lnMean and lnSigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            ' Bounds are upper indices, so both bounds above zero means at least a
                            ' 2x2 array, and both bounds zero means a single element. Neither is a
                            ' 1x2 or 2x1 vector.
                            If (v.ArrayRowBound > 0) = (v.ArrayColumnBound > 0) Then
                                errorMessage = "expects first argument to be an array containing the lnMean and lnSigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            ' Only the first two elements are read, so longer vectors pass. A 1x3
                            ' array has ArrayRowBound 0 and ArrayColumnBound 2, so it clears the
                            ' shape test and its third element is ignored.
                            If v(0, 0).ValueType <> ValueTypeEnum.Number Then
                                errorMessage = "expects first argument to be an array containing the lnMean and lnSigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            ' A positive row bound here can only mean a single column, because the
                            ' shape test already excluded both bounds being positive.
                            If v.ArrayRowBound > 0 Then '2x1 column vector
                                If v(1, 0).ValueType <> ValueTypeEnum.Number Then
                                    errorMessage = "expects first argument to be an array containing the lnMean and lnSigma values."
                                    validFunction = True
                                    success = False
                                    Exit Select
                                End If
                                validFunction = True
                                ' False selects the cumulative form. LogNormPDF below passes True
                                ' through the same helper.
                                success = LogNormCDForPDF(v(0, 0), v(1, 0), gvArgs(1), False, returnValue, errorMessage)
                            Else                            '1x2 row vector
                                If v(0, 1).ValueType <> ValueTypeEnum.Number Then
                                    errorMessage = "expects first argument to be an array containing the lnMean and lnSigma values."
                                    validFunction = True
                                    success = False
                                    Exit Select
                                End If
                                validFunction = True
                                success = LogNormCDForPDF(v(0, 0), v(0, 1), gvArgs(1), False, returnValue, errorMessage)
                            End If
                        ElseIf gvArgs.Count = 3 Then
                            validFunction = True
                            ' The three-argument form takes lnMean, lnSigma and the point as
                            ' separate values and leaves their validation entirely to
                            ' LogNormCDForPDF.
                            success = LogNormCDForPDF(gvArgs(0), gvArgs(1), gvArgs(2), False, returnValue, errorMessage)
                        End If
                    Case "LogNormPDF"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = LogNormCDForPDF(gvArgs(0), gvArgs(1), gvArgs(2), True, returnValue, errorMessage)
                        End If
                    Case "MeanLn"
                        validFunction = True
                        ' VB identifiers are case-insensitive, so MeanLN here names the same
                        ' helper however its declaration is cased.
                        success = MeanLN(gvArgs.ToArray, returnValue, errorMessage)
                    Case "Magnitude"
                        validFunction = True
                        success = Magnitude(gvArgs(0), returnValue, errorMessage)
                    Case "Median"
                        validFunction = True
                        success = Median(gvArgs.ToArray, returnValue, errorMessage)
                    Case "NormCDF"
                        If gvArgs.Count = 2 Then
                            ' NormCDF uses the same unpacking as LogNormCDF, with mean and sigma
                            ' in place of lnMean and lnSigma. The two blocks duplicate each other,
                            ' so a change to the accepted shapes must be made in both.
                            Dim v As GeneralValue = gvArgs(0)
                            If v.ValueType <> ValueTypeEnum.Array Then
                                errorMessage = "expects first argument to be an array containing the mean and sigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            If (v.ArrayRowBound > 0) = (v.ArrayColumnBound > 0) Then
                                errorMessage = "expects first argument to be an array containing the mean and sigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            If v(0, 0).ValueType <> ValueTypeEnum.Number Then
                                errorMessage = "expects first argument to be an array containing the mean and sigma values."
                                validFunction = True
                                success = False
                                Exit Select
                            End If
                            If v.ArrayRowBound > 0 Then '2x1 column vector
                                If v(1, 0).ValueType <> ValueTypeEnum.Number Then
                                    errorMessage = "expects first argument to be an array containing the mean and sigma values."
                                    validFunction = True
                                    success = False
                                    Exit Select
                                End If
                                validFunction = True
                                ' Column vector: sigma comes from the second row. In the
                                ' row-vector branch it comes from the second column.
                                success = NormCDForPDF(v(0, 0), v(1, 0), gvArgs(1), False, returnValue, errorMessage)
                            Else                            '1x2 row vector
                                If v(0, 1).ValueType <> ValueTypeEnum.Number Then
                                    errorMessage = "expects first argument to be an array containing the mean and sigma values."
                                    validFunction = True
                                    success = False
                                    Exit Select
                                End If
                                validFunction = True
                                success = NormCDForPDF(v(0, 0), v(0, 1), gvArgs(1), False, returnValue, errorMessage)
                            End If
                        ElseIf gvArgs.Count = 3 Then
                            validFunction = True
                            success = NormCDForPDF(gvArgs(0), gvArgs(1), gvArgs(2), False, returnValue, errorMessage)
                        End If
                    Case "NormPDF"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = NormCDForPDF(gvArgs(0), gvArgs(1), gvArgs(2), True, returnValue, errorMessage)
                        End If
                    Case "Now"
                        ' Now and Today ignore any arguments and return immediately, skipping both
                        ' the validFunction bookkeeping and the message prefix. Now keeps the
                        ' current time of day, while DateTime.Today has its time set to midnight.
                        returnValue.Date = DateTime.Now
                        Return True
                    Case "NumRng"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            ' Two arguments pass Nothing for NumRng's optional third value, so the
                            ' helper has one signature for both forms.
                            success = NumRng(gvArgs(0), gvArgs(1), Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = NumRng(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "OnLine"
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            ' Three arguments get a fixed tolerance of 0.000001, wrapped as a
                            ' GeneralValue, in the fourth slot. Any count other than three takes
                            ' the else branch and reads gvArgs(3) as the user's tolerance.
                            success = OnLine(gvArgs(0), gvArgs(1), gvArgs(2), GeneralValue.GetNew(0.000001), returnValue, errorMessage)
                        Else
                            validFunction = True
                            success = OnLine(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), returnValue, errorMessage)
                        End If
                    Case "PolyVals"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = PolyVals(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "PunchStress"
                        If gvArgs.Count = 6 Then
                            validFunction = True
                            success = PunchStress(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), gvArgs(4), gvArgs(5), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 7 Then
                            validFunction = True
                            success = PunchStress(gvArgs(0), gvArgs(1), gvArgs(2), gvArgs(3), gvArgs(4), gvArgs(5), gvArgs(6), returnValue, errorMessage)
                        End If
                    Case "Regex"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Regex(gvArgs(0), gvArgs(1), Nothing, returnValue, errorMessage)
                        ElseIf gvArgs.Count = 3 Then
                            validFunction = True
                            success = Regex(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "Right"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Right(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "Rotate"
                        ' Any count other than two goes to the three-argument overload, so only
                        ' the two-argument form is tested explicitly.
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Rotate(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        Else
                            validFunction = True
                            success = Rotate(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "Rotate90"
                        ' As with Rotate, any count other than one takes the two-argument path.
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            success = Rotate90(gvArgs(0), returnValue, errorMessage)
                        Else
                            validFunction = True
                            success = Rotate90(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "Round"
                        If gvArgs.Count = 1 Then
                            validFunction = True
                            ' Omitted Round options are passed as Nothing, in order, so Round(x,
                            ' n) fills only the second slot.
                            success = Round(gvArgs(0), Nothing, Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Round(gvArgs(0), gvArgs(1), Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = Round(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "RoundN" '(expression, numSigFigs, [addTrailingZeroTerms])
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            ' Omitting the third argument passes Nothing, leaving RoundN to apply
                            ' its own behaviour when addTrailingZeroTerms is not supplied.
                            success = RoundN(gvArgs(0), gvArgs(1), Nothing, returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = RoundN(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "RunningAvg"
                        validFunction = True
                        ' RunningAvg reads the first three arguments without a count check.
                        success = RunningAvg(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                    Case "Split"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = Split(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                    Case "StdDev"
                        validFunction = True
                        ' StdDev and StdDevLn share one helper over the whole argument list. The
                        ' Boolean flag is True only for StdDevLn.
                        success = StdDev(gvArgs.ToArray, False, returnValue, errorMessage)
                    Case "StdDevLn"
                        validFunction = True
                        success = StdDev(gvArgs.ToArray, True, returnValue, errorMessage)
                    Case "SubArray"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = SubArray(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        End If
                        If gvArgs.Count = 3 Then
                            validFunction = True
                            success = SubArray(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "SubStr"
                        If gvArgs.Count = 2 Then
                            validFunction = True
                            success = SubStr(gvArgs(0), gvArgs(1), returnValue, errorMessage)
                        ElseIf gvArgs.Count = 3 Then
                            validFunction = True
                            success = SubStr(gvArgs(0), gvArgs(1), gvArgs(2), returnValue, errorMessage)
                        End If
                    Case "Today"
                        returnValue.Date = DateTime.Today
                        Return True
                    Case "Transpose"
                        ' Unlike the other single-argument cases, Transpose checks the type here.
                        ' A non-array sets validFunction True so it is reported as a failure of
                        ' this function, not as 'not found'.
                        If gvArgs(0).ValueType = ValueTypeEnum.Array Then
                            validFunction = True
                            success = Transpose(gvArgs(0), returnValue, errorMessage)
                        Else
                            errorMessage = "Requires a single array argument."
                            validFunction = True
                            success = False
                        End If
                    Case "UnitVector"
                        validFunction = True
                        success = UnitVector(gvArgs(0), returnValue, errorMessage)
                End Select

                ' A matched function that failed gets its helper's reason prefixed. With
                ' FunctionName "Transpose" and a non-array argument, the message becomes "Function
                ' 'Transpose': Requires a single array argument."
                If validFunction Then
                    If Not success Then
                        errorMessage = "Function '" & fm.FunctionName & "': " & errorMessage
                    End If
                Else
                    ' Reached for an unknown method name or a count that no branch accepts. With
                    ' FunctionName "Angle" and four arguments, this gives "Function 'Angle' not
                    ' found for (4) arguments." and success stays False.
                    errorMessage = "Function '" & fm.FunctionName & "' not found for (" & gvArgs.Count.ToString & ") arguments."
                End If

                Return success

            End Function

            ''' <summary>
            ''' Converts the single argument to a 2d vector and returns Vector2d.Angle of it as a
            ''' number tagged with radian units. The units the conversion reports for the vector
            ''' play no part in the result.
            ''' </summary>
            Public Shared Function Angle(v As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

                Dim v2d As Vector2d = Nothing
                Dim vUnits As Units = Nothing

                If Not GeneralValue.ConvertToVector2d(v, v2d, vUnits, errorMessage) Then
                    ' The conversion's own reason is kept and given a prefix here, and Evaluate
                    ' later puts the function name in front of both.
                    errorMessage = "Vector argument invalid: " & errorMessage
                    Return False
                End If

                GeneralValue.SetNumberAndUnits(returnValue, Vector2d.Angle(v2d), Units.RadianUnits)

                Return True

            End Function

            ''' <summary>
            ''' Angle between two vectors of the same dimension, either 2d or 3d. ConvertToVector
            ''' yields the general VectorBase, so the dimension is read from RowBound before the
            ''' concrete type is chosen.
            ''' </summary>
            Public Shared Function Angle(v0 As GeneralValue, v1 As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

                Dim angleval As Double

                Dim v0Units As Units = Nothing
                Dim v1Units As Units = Nothing

                Dim vector0 As VectorBase = Nothing
                Dim vector1 As VectorBase = Nothing

                ' Each vector is converted separately so the message can say which argument
                ' failed. The first failure returns before the second argument is examined.
                If Not GeneralValue.ConvertToVector(v0, vector0, v0Units, errorMessage) Then
                    errorMessage = "First vector argument invalid: " & errorMessage
                    Return False
                End If
                If Not GeneralValue.ConvertToVector(v1, vector1, v1Units, errorMessage) Then
                    errorMessage = "Second vector argument invalid: " & errorMessage
                    Return False
                End If

                ' RowBound is an upper index: 1 means two components and 2 means three. Equal
                ' bounds are required first, and then anything with four or more components is
                ' rejected.
                If vector0.RowBound <> vector1.RowBound Then
                    errorMessage = "Requires two vector arguments of the same dimension."
                    Return False
                Else
                    If vector0.RowBound > 2 Then
                        errorMessage = "Valid for 2d or 3d vectors only."
                        Return False
                    End If
                    If vector0.RowBound = 1 Then
                        ' Casting through Object lets DirectCast target the concrete vector type
                        ' without relying on any declared relation to VectorBase. At run time the
                        ' object must really be that type, or an InvalidCastException is thrown.
                        angleval = Vector2d.Angle(DirectCast(DirectCast(vector0, Object), Vector2d), DirectCast(DirectCast(vector1, Object), Vector2d))
                    Else
                        ' A RowBound of 2, meaning three components, takes the Vector3d path.
                        angleval = Vector3d.Angle(DirectCast(DirectCast(vector0, Object), Vector3d), DirectCast(DirectCast(vector1, Object), Vector3d))
                    End If
                End If

                ' The result is tagged with radian units whatever units the input vectors carried.
                GeneralValue.SetNumberAndUnits(returnValue, angleval, Units.RadianUnits)

                Return True

            End Function

            ''' <summary>
            ''' Variant limited to 2d vectors, whose third argument is forwarded to Vector2d.Angle
            ''' as its Boolean flag.
            ''' </summary>
            Public Shared Function Angle(v0 As GeneralValue, v1 As GeneralValue, returnPositiveAngle As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

                Dim angleval As Double

                Dim v0Units As Units = Nothing
                Dim v1Units As Units = Nothing

                Dim vector0 As Vector2d = Nothing
                Dim vector1 As Vector2d = Nothing

                ' The flag is type-checked before either vector is converted, so a non-Boolean
                ' flag is reported even when the vectors are also invalid.
                If returnPositiveAngle.ValueType <> ValueTypeEnum.Boolean Then
                    errorMessage = "ReturnPositiveAngle argument expected to be Boolean."
                    Return False
                End If

                ' There is no dimension branch in this overload: both values go straight through
                ' ConvertToVector2d, and a failure there ends the call with the argument's
                ' position in the message.
                If Not GeneralValue.ConvertToVector2d(v0, vector0, v0Units, errorMessage) Then
                    errorMessage = "First vector argument invalid: " & errorMessage
                    Return False
                End If
                If Not GeneralValue.ConvertToVector2d(v1, vector1, v1Units, errorMessage) Then
                    errorMessage = "Second vector argument invalid: " & errorMessage
                    Return False
                End If

                ' Only here does the flag's value matter. It is read as .Boolean after the earlier
                ' type check, so it cannot be some other kind of value.
                angleval = Vector2d.Angle(vector0, vector1, returnPositiveAngle.Boolean)

                ' As in the other overloads, the result is stored as a plain number with radian
                ' units.
                GeneralValue.SetNumberAndUnits(returnValue, angleval, Units.RadianUnits)

                Return True

            End Function

        End Class
    End Class
End Namespace
