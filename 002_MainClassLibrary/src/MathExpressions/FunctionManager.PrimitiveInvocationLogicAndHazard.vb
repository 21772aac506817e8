' Converts parsed argument values into the plain .NET arguments that a reflected static math
' method expects, invokes that method, and puts units back on the result. The file also holds
' boolean combinators, a site-class coefficient lookup and a piecewise period-dependent curve.
' ProcessArgs runs first: it flattens array arguments for Max, Min and Sum, checks type and unit
' rules by method name, and fills an Object array. On the first bad argument it returns False with
' an error message. ProcessResult then invokes the method with that array and picks the result's
' units by the same method name, so a unit stripped or converted in ProcessArgs comes back only
' through the matching case there. The two coefficient dictionaries are shared and built lazily on
' first lookup.
Imports System.Reflection
Imports MainClassLibrary.MathExpressions.FunctionManager

Namespace MathExpressions
Partial Public Class FunctionManager

    Partial Private Class FunctionsPrimative

        ''' <summary>
        ''' Returns True with returnArgVals filled, one entry per argument, in the type and units
        ''' the target method needs. Returns False with errorMessage set as soon as one argument
        ''' breaks its method's rule. Dispatch is on fm.MethodName, while messages quote
        ''' fm.FunctionName.
        ''' </summary>
        Private Shared Function ProcessArgs(ByVal fm As FunctionMetadata, ByRef gvArgs As List(Of GeneralValue), ByRef returnArgVals As Object(), ByRef errorMessage As String) As Boolean

            Dim functionName As String = fm.FunctionName
            Dim methodName As String = fm.MethodName

            'Handle special case functions: more than one signature must be supported depending on argument types.
            '--------------------------------------------------------------------------------------------------------------
            Select Case methodName
                ' These three accept array arguments, flattened in place. For example, Max(1, [2,
                ' 3]) becomes three scalar arguments. Because gvArgs is ByRef, the caller's list
                ' is replaced by the flattened one.
                Case "Max", "Min", "Sum"

                    'Allow arguments of type array to be unwrapped. No other functions allow this to be done generically.
                    Dim tempArgList As New List(Of GeneralValue)(New GeneralValue() {})
                    For i As Integer = 0 To gvArgs.Count - 1
                        If gvArgs(i).ValueType = ValueTypeEnum.Array Then
                            Dim enumerator As IEnumerator = GeneralValue.GetArrayEnumerator(gvArgs(i))
                            While enumerator.MoveNext()
                                tempArgList.Add(CType(enumerator.Current, GeneralValue), False)
                            End While
                        Else
                            tempArgList.Add(gvArgs(i), False)
                        End If
                    Next
                    gvArgs = tempArgList

            End Select


            'Initial processing
            '--------------------------------------------------------------------------------------------------------------------
            ReDim returnArgVals(gvArgs.Count - 1)
            Dim gv As GeneralValue
            Dim i1 As Integer

            'Handle special case basic math functions
            Select Case methodName

                'Permitted only for unitless numbers, dimensionless result
                '------------------------------------------------------------------------------------
                Case "Acos", "Asin", "Atan", "Cosh", "Sinh", "Tanh", "Log", "Log10"

                    ' Each argument must be a number with no units. It is converted to the
                    ' declared parameter type at the same position in fm.MethodTypes.
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        ElseIf gv.Units IsNot Nothing Then
                            errorMessage = "Function '" & functionName & "' only defined for unitless arguments."
                            Return False
                        End If
                        ' Convert.ChangeType turns the Double into the parameter type. Passing an
                        ' Object of the wrong type to MethodInfo.Invoke would fail at the call.
                        returnArgVals(i) = Convert.ChangeType(gv.Number, fm.MethodTypes(i))
                    Next

                    'Special case: allow implicit unit conversion of radians
                    '-------------------------------------------------------------------------------------------------------------------------
                Case "Cos", "Sin", "Tan"

                    ' Each argument is converted into radians, so a value already in radians, or
                    ' in any unit that TryConvert accepts as convertible to radians, reaches the
                    ' method as a plain number. Whether a unitless value converts is left to
                    ' TryConvert.
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If

                        Dim radians As Units = Units.GetUnits("rad")
                        If Not Units.TryConvert(gv.Number, gv.Units, radians, returnArgVals(i)) Then
                            errorMessage = "Function '" & functionName & "' cannot accept arguments with units '" & gv.Units.ToString & "'."
                            Return False
                        End If
                    Next

                    'Special case: Units of result are units of argument
                    '-------------------------------------------------------------------------------------
                Case "Ceiling", "Floor", "Truncate", "Abs", "CubeRoot", "Sqrt", "Sign"

                    ' Numbers pass through unchanged, with their units ignored here. ProcessResult
                    ' reattaches them: the first argument's units for Ceiling, Floor, Truncate and
                    ' Abs, the units raised to 1/2 or 1/3 for Sqrt and CubeRoot, and none for
                    ' Sign.
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If
                        returnArgVals(i) = gv.Number

                    Next

                ' Every argument is brought to one common unit: the first non-null units in the
                ' list. This matches the units ProcessResult attaches to the result. For example,
                ' Sum(1 ft, 12 in) converts the second value to feet.
                Case "Max", "Min", "Sum", "Bounded", "Atan2", "SRSS"

                    Dim commonUnits As Units = Nothing
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If

                        If i = 0 Then
                            commonUnits = gv.Units
                            returnArgVals(i) = gv.Number
                        Else
                            ' A unitless argument that came first fixes no unit, so the first
                            ' argument with units then takes over as the common one. Earlier
                            ' unitless values are left as their raw numbers, so Max(2, 3 m)
                            ' compares 2 and 3 in metres.
                            If commonUnits Is Nothing AndAlso gv.Units IsNot Nothing Then
                                commonUnits = gv.Units
                                returnArgVals(i) = gv.Number
                            ElseIf Not Units.TryConvert(gv.Number, gv.Units, commonUnits, returnArgVals(i)) Then
                                errorMessage = "Arguments must have compatible units ."
                                Return False
                            End If
                        End If
                    Next

                    'Special case: boolean arguments
                Case "Not"

                    ' Only Boolean arguments are accepted, and they are passed as the raw Boolean.
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)

                        If gv.ValueType <> ValueTypeEnum.Boolean Then
                            errorMessage = "Function '" & functionName & "' only defined for boolean arguments."
                            Return False
                        End If

                        returnArgVals(i) = gv.Boolean
                    Next

                    'Special case: integers
                Case "Factorial", "Choose", "Permute"
                    ' Arguments must be unitless whole numbers of zero or more. Each is passed as
                    ' an Integer, not as a Double.
                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If

                        If gv.Units IsNot Nothing Then
                            errorMessage = "Function '" & functionName & "' only defined for unitless arguments."
                            Return False
                        End If

                        ' CInt rounds, so a non-integer fails the equality test. For example, 2.5
                        ' rounds to 2, and 2 <> 2.5 is rejected.
                        i1 = CInt(gv.Number)
                        If i1 <> gv.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for integer argments."
                            Return False
                        End If
                        If gv.Number < 0 Then
                            errorMessage = "Function '" & functionName & "' only defined for integers greater than or equal to zero."
                            Return False
                        End If

                        returnArgVals(i) = i1
                    Next


                    'Special case: units treatment for polynomial solving
                Case "SolveCubic"

                    If gvArgs.Count <> 4 Then
                        errorMessage = "Function '" & functionName & "' requires four arguments."
                        Return False
                    End If

                    ' The second argument's units, call them u, set the scale. The third argument
                    ' must convert to u squared and the fourth to u cubed, while the first must be
                    ' unitless. With a unitless second argument all the targets are Nothing, and
                    ' TryConvert decides.
                    Dim units1 As Units = gvArgs(1).Units
                    Dim units2 As Units
                    Dim units3 As Units
                    If units1 Is Nothing Then
                        units2 = Nothing
                        units3 = Nothing
                    Else
                        units2 = Units.GetUnitsRaisedToPower(units1, 2)
                        units3 = Units.GetUnitsRaisedToPower(units1, 3)
                    End If

                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If

                        Select Case i
                            Case 0
                                If gv.Units IsNot Nothing Then
                                    errorMessage = "Function '" & functionName & "' requires first argument with no units."
                                    Return False
                                End If
                                returnArgVals(i) = gv.Number
                            Case 1
                                ' The second argument is passed as is. Its units are what
                                ' ProcessResult gives to each returned root.
                                returnArgVals(i) = gv.Number
                            Case 2
                                If Not Units.TryConvert(gv.Number, gv.Units, units2, returnArgVals(i)) Then
                                    errorMessage = "Function '" & functionName & "' requires third argument to have units compatible with the sqare of the units of the second argument."
                                    Return False
                                End If
                            Case 3
                                If Not Units.TryConvert(gv.Number, gv.Units, units3, returnArgVals(i)) Then
                                    errorMessage = "Function '" & functionName & "' requires third argument to have units compatible with the sqare of the units of the second argument."
                                    Return False
                                End If
                        End Select
                    Next

                Case "SolveQuadratic"

                    If gvArgs.Count <> 3 Then
                        errorMessage = "Function '" & functionName & "' requires three arguments."
                        Return False
                    End If

                    ' Same scheme as SolveCubic with three coefficients. The first is unitless,
                    ' the second defines u, and the third is converted to u squared.
                    Dim units2 As Units = gvArgs(1).Units
                    If units2 IsNot Nothing Then
                        units2 = Units.GetUnitsRaisedToPower(units2, 2)
                    End If

                    For i As Integer = 0 To returnArgVals.Length - 1

                        gv = gvArgs(i)
                        If gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Function '" & functionName & "' only defined for numeric arguments."
                            Return False
                        End If

                        Select Case i
                            Case 0
                                If gv.Units IsNot Nothing Then
                                    errorMessage = "Function '" & functionName & "' requires first argument with no units."
                                    Return False
                                End If
                                returnArgVals(i) = gv.Number
                            Case 1
                                returnArgVals(i) = gv.Number
                            Case 2
                                If Not Units.TryConvert(gv.Number, gv.Units, units2, returnArgVals(i)) Then
                                    errorMessage = "Function '" & functionName & "' requires third argument to have units compatible with the sqare of the units of the second argument."
                                    Return False
                                End If
                        End Select
                    Next


                ' Any other method gets each value extracted and converted to its declared
                ' parameter type. Unlike the cases above, exceptions from extraction or conversion
                ' are caught here and turned into an error message.
                Case Else

                    'Generic processing of arguments:
                    '---------------------------------------------------------------------------------------------------------------
                    Try

                        For i As Integer = 0 To returnArgVals.Length - 1
                            gv = gvArgs(i)
                            returnArgVals(i) = Convert.ChangeType(GeneralValue.ExtractValue(gv, Nothing), fm.MethodTypes(i))
                        Next

                    Catch ex As Exception
                        errorMessage = "Invalid argument for function '" & functionName & "': " & ex.Message
                        Return False
                    End Try
            End Select

            Return True

        End Function

        ''' <summary>
        ''' Invokes the static method, with Nothing as the target, on the arguments prepared by
        ''' ProcessArgs, and stores the result in returnValue. An exception thrown inside the method
        ''' reaches the caller wrapped by reflection. Units are then set by method name, and names
        ''' without a case keep whatever SetValue produced.
        ''' </summary>
        Private Shared Sub ProcessResult(ByVal fm As FunctionMetadata, ByVal argList As List(Of GeneralValue), ByVal args As Object(), ByRef returnValue As GeneralValue)

            Dim unitConversion As Double
            Dim mi As MethodInfo = fm.MethodInfo
            GeneralValue.SetValue(returnValue, mi.Invoke(Nothing, args))
            Dim resultUnits As Units
            Dim enumerator As IEnumerator
            Dim gv As GeneralValue
            Dim doubleVal As Double

            Select Case fm.MethodName

                ' The inverse trig functions and Atan2 return angles, so the result is tagged in
                ' radians.
                Case "Acos", "Asin", "Atan", "Atan2"
                    returnValue.Units = Units.GetUnits("rad")

                ' The result takes the first non-null units in argList. This is the same unit
                ' ProcessArgs converted all the values into, provided argList is the flattened
                ' list it produced.
                Case "Max", "Min", "Sum", "Bounded", "SRSS"
                    resultUnits = Nothing
                    For i As Integer = 0 To argList.Count - 1
                        If argList(i).Units IsNot Nothing Then
                            resultUnits = argList(i).Units
                            Exit For
                        End If
                    Next
                    returnValue.Units = resultUnits

                    'Units of result are units of first argument
                Case "Ceiling", "Floor", "Truncate", "Abs"
                    returnValue.Units = argList(0).Units
                ' Roots carry the second argument's units. An array result has each element
                ' tagged, and a single number is tagged directly.
                Case "SolveQuadratic", "SolveCubic"
                    If returnValue.ValueType = ValueTypeEnum.Array Then
                        enumerator = GeneralValue.GetArrayEnumerator(returnValue)
                        While enumerator.MoveNext()
                            gv = CType(enumerator.Current, GeneralValue)
                            gv.Units = argList(1).Units
                        End While
                    ElseIf returnValue.ValueType = ValueTypeEnum.Number Then
                        returnValue.Units = argList(1).Units
                    End If

                ' The units are raised to 1/2 or 1/3 and then simplified. Simplification can
                ' change the unit form, so the returned factor rescales the number to match the
                ' new units.
                Case "CubeRoot", "Sqrt"
                    doubleVal = 0.5
                    If fm.MethodName = "CubeRoot" Then doubleVal = 1 / 3
                    If argList(0).Units Is Nothing Then
                        returnValue.Units = Nothing
                    Else
                        Dim newUnits As Units = Nothing
                        Units.GetSimplifiedUnits(Units.GetUnitsRaisedToPower(argList(0).Units, doubleVal), newUnits, unitConversion)
                        GeneralValue.SetNumberAndUnits(returnValue, returnValue.Number * unitConversion, newUnits)
                    End If

                ' These results are dimensionless, so the units are cleared.
                Case "Cos", "Sin", "Tan", "Cosh", "Sinh", "Tanh", "Log", "Log10", "Sign", "Not", "LogNormalCDF", "LogNormalPDF"
                    returnValue.Units = Nothing

            End Select

        End Sub

#Region " Combinations "

        ''' <summary>
        ''' Stops at the first False. With no arguments it returns True.
        ''' </summary>
        Public Shared Function [And](ByVal ParamArray vals() As Boolean) As Boolean
            For Each val As Boolean In vals
                If Not val Then Return False
            Next
            Return True
        End Function

        Public Shared Function [Not](ByVal val As Boolean) As Boolean
            Return Not val
        End Function

        ''' <summary>
        ''' Stops at the first True. With no arguments it returns False.
        ''' </summary>
        Public Shared Function [Or](ByVal ParamArray vals() As Boolean) As Boolean
            For Each val As Boolean In vals
                If val Then Return True
            Next
            Return False
        End Function

#End Region

#Region " Hazard Calcs "

        ''' <summary>
        ''' F has no coefficient row. GetFa and GetFv return 0 for it before any dictionary lookup.
        ''' </summary>
        Private Enum SiteClassEnum
            A
            B
            C
            D
            E
            F
        End Enum

        ''' <summary>
        ''' Each row holds five coefficients, matched by position to the Ss breakpoints 0.25, 0.5,
        ''' 0.75, 1.0 and 1.25 used in GetFa. It is called only when FaDict is still Nothing.
        ''' </summary>
        Private Shared Sub InitFaDict()
            FaDict = New Dictionary(Of SiteClassEnum, Double())
            Dim arr As Double()
            arr = {0.8, 0.8, 0.8, 0.8, 0.8}
            FaDict.Add(SiteClassEnum.A, arr)
            arr = {1.0, 1.0, 1.0, 1.0, 1.0}
            FaDict.Add(SiteClassEnum.B, arr)
            arr = {1.2, 1.2, 1.1, 1.0, 1.0}
            FaDict.Add(SiteClassEnum.C, arr)
            arr = {1.6, 1.4, 1.2, 1.1, 1.0}
            FaDict.Add(SiteClassEnum.D, arr)
            arr = {2.5, 1.7, 1.2, 0.9, 0.9}
            FaDict.Add(SiteClassEnum.E, arr)
        End Sub

        ''' <summary>
        ''' Five coefficients per row, matched by position to the S1 breakpoints 0.1 to 0.5 in
        ''' GetFv. It is built on first use, like FaDict.
        ''' </summary>
        Private Shared Sub InitFvDict()
            FvDict = New Dictionary(Of SiteClassEnum, Double())
            Dim arr As Double()
            arr = {0.8, 0.8, 0.8, 0.8, 0.8}
            FvDict.Add(SiteClassEnum.A, arr)
            arr = {1.0, 1.0, 1.0, 1.0, 1.0}
            FvDict.Add(SiteClassEnum.B, arr)
            arr = {1.7, 1.6, 1.5, 1.4, 1.3}
            FvDict.Add(SiteClassEnum.C, arr)
            arr = {2.4, 2.0, 1.8, 1.6, 1.5}
            FvDict.Add(SiteClassEnum.D, arr)
            arr = {3.5, 3.2, 2.8, 2.4, 2.4}
            FvDict.Add(SiteClassEnum.E, arr)
        End Sub

        ''' <summary>
        ''' Surrounding double quotes are trimmed from the site letter, and the parse is
        ''' case-sensitive. A name that does not parse, and class F, both return 0. Below the first
        ''' breakpoint the first coefficient is returned, and above the last one the last, so for
        ''' class D, Ss 0.1 gives 1.6 and Ss 2.0 gives 1.0. Values in between go to Math1.Linterp.
        ''' </summary>
        Public Shared Function GetFa(ByVal site As String, ByVal Ss As Double)
            Dim siteClass As SiteClassEnum
            If [Enum].TryParse(Of SiteClassEnum)(site.Trim(""""c), siteClass) = False Then Return 0
            If siteClass = SiteClassEnum.F Then Return 0
            If FaDict Is Nothing Then InitFaDict()
            Dim arr As Double() = FaDict(siteClass)
            Select Case Ss
                Case Is <= 0.25 : Return arr(0)
                Case Is >= 1.25 : Return arr(4)
                Case Else : Return Math1.Linterp(Ss, {0.25, 0.5, 0.75, 1.0, 1.25}, arr)
            End Select
        End Function

        ''' <summary>
        ''' Same lookup as GetFa, but on S1 with breakpoints 0.1 to 0.5. For class C, S1 0.05 gives
        ''' 1.7 and S1 0.9 gives 1.3.
        ''' </summary>
        Public Shared Function GetFv(ByVal site As String, ByVal S1 As Double)
            Dim siteClass As SiteClassEnum
            If [Enum].TryParse(Of SiteClassEnum)(site.Trim(""""c), siteClass) = False Then Return 0
            If siteClass = SiteClassEnum.F Then Return 0
            If FvDict Is Nothing Then InitFvDict()
            Dim arr As Double() = FvDict(siteClass)
            Select Case S1
                Case Is <= 0.1 : Return arr(0)
                Case Is >= 0.5 : Return arr(4)
                Case Else : Return Math1.Linterp(S1, {0.1, 0.2, 0.3, 0.4, 0.5}, arr)
            End Select
        End Function

        Private Enum SpecTypeEnum
            Displacement
            Velocity
            Acceleration
        End Enum

        ''' <summary>
        ''' The overloads without TL pass 8 as TL. Those with TL pass it through unchanged.
        ''' </summary>
        Public Shared Function SpecA(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, 8, DbeOrMce, SpecTypeEnum.Acceleration)
        End Function

        Public Shared Function SpecD(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, 8, DbeOrMce, SpecTypeEnum.Displacement)
        End Function

        Public Shared Function SpecV(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, 8, DbeOrMce, SpecTypeEnum.Velocity)
        End Function

        Public Shared Function SpecA(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String, ByVal TL As Double) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, TL, DbeOrMce, SpecTypeEnum.Acceleration)
        End Function

        Public Shared Function SpecD(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String, ByVal TL As Double) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, TL, DbeOrMce, SpecTypeEnum.Displacement)
        End Function

        Public Shared Function SpecV(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal DbeOrMce As String, ByVal TL As Double) As Double
            Return SpecGeneric(T, Ss, S1, Fa, Fv, TL, DbeOrMce, SpecTypeEnum.Velocity)
        End Function

        ''' <summary>
        ''' Builds a piecewise curve from the peak Fa*Ss and the value Fv*S1. It ramps from 0.4
        ''' times the peak at T = 0 up to the peak at TShortCorner, holds flat until TLongCorner,
        ''' falls as 1/T until TL, then falls as 1/T squared. Each piece meets the next at its
        ''' boundary. Example: Fa = 1.0, Ss = 1.0, Fv = 1.6, S1 = 0.4 give peak 1.0, value 0.64 and
        ''' corners 0.128 and 0.64, so T = 1.0 with TL = 8 gives 0.64.
        ''' </summary>
        Private Shared Function SpecGeneric(ByVal T As Double, ByVal Ss As Double, ByVal S1 As Double, ByVal Fa As Double, ByVal Fv As Double, ByVal TL As Double, ByVal haz As String, ByVal specType As SpecTypeEnum) As Double

            Dim sa As Double
            ' Only "MCE", compared case-insensitively after trimming quotes, keeps the full value.
            ' Any other string, including an empty one, is scaled by 0.667, so the example above
            ' becomes 0.42688.
            Dim isMce As Boolean = haz.Trim(""""c).ToUpper = "MCE"

            Dim maxSpecA As Double = Fa * Ss
            Dim maxSpecV As Double = Fv * S1
            ' The short corner is always one fifth of the long corner. When Fa*Ss is 0, as a 0
            ' from GetFa makes it, these Double divisions give infinity or NaN instead of
            ' throwing.
            Dim TShortCorner As Double = 0.2 * maxSpecV / maxSpecA
            Dim TLongCorner As Double = maxSpecV / maxSpecA

            If T < TShortCorner Then
                sa = maxSpecA * (0.4 + 0.6 * T / TShortCorner)
            ElseIf T < TLongCorner Then
                sa = maxSpecA
            ElseIf T < TL Then
                sa = maxSpecV / T
            Else
                sa = maxSpecV * TL / (T ^ 2)
            End If

            If Not isMce Then sa *= 0.667

            ' Velocity multiplies the acceleration value by T/(2π) and displacement by its square,
            ' each also multiplied by 386.4. At T = 0 both are therefore 0.
            Select Case specType
                Case SpecTypeEnum.Acceleration : Return sa
                Case SpecTypeEnum.Velocity : Return sa * (T / 2 / Math.PI) * 386.4
                Case SpecTypeEnum.Displacement : Return sa * ((T / 2 / Math.PI) ^ 2) * 386.4
            End Select

        End Function

#End Region

    End Class

    Partial Private Class FunctionsSubexpression


    End Class

End Class

End Namespace
