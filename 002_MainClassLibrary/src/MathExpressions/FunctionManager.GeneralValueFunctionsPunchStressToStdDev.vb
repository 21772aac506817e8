' Supplies expression functions that take GeneralValue arguments and report invalid input by
' returning False with a message in errorMessage, leaving returnValue to carry the result on
' success. The punching-stress routine computes section geometry as plain Doubles in the first
' argument's units. It then wraps that geometry back into GeneralValues so units carry through the
' stress divisions. The rotation functions convert inputs to Vector2d, rotate them, and rebuild an
' array whose orientation follows the input. Text helpers wrap String and Regex calls, and
' rounding delegates to GeneralValue.Round. The running-average and standard-deviation routines
' accumulate over arrays, and StdDev flattens nested arrays through two mutually recursive
' helpers.
Imports MainClassLibrary.VariableTypes
Imports System.Text
Imports MainClassLibrary.MathExpressions.ExpressionGeneralValue

Namespace MathExpressions
Partial Public Class FunctionManager

    Partial Private Class FunctionsGeneralValue

        ''' <summary>
        ''' Every numeric argument must be a Number, and bx and by must also be non-zero. The units
        ''' check applies only to non-zero values, so d, P, Mx or My may be a bare 0. The condition
        ''' text picks one of four perimeter layouts. The result is |P/Ap| + |Mx/WppX| + |My/WppY|,
        ''' in whatever units GeneralValue.Operate derives from those quotients.
        ''' </summary>
        Public Shared Function PunchStress(ByVal bx As GeneralValue, ByVal by As GeneralValue, ByVal d As GeneralValue, ByVal P As GeneralValue, ByVal Mx As GeneralValue, ByVal My As GeneralValue, ByVal condition As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            If bx.ValueType <> ValueTypeEnum.Number Then errorMessage = "'b1' argument is not numeric." : Return False
            If by.ValueType <> ValueTypeEnum.Number Then errorMessage = "'b2' argument is not numeric." : Return False
            If d.ValueType <> ValueTypeEnum.Number Then errorMessage = "'d' argument is not numeric." : Return False
            If P.ValueType <> ValueTypeEnum.Number Then errorMessage = "'P' argument is not numeric." : Return False
            If Mx.ValueType <> ValueTypeEnum.Number Then errorMessage = "'Mx' argument is not numeric." : Return False
            If My.ValueType <> ValueTypeEnum.Number Then errorMessage = "'My' argument is not numeric." : Return False
            If condition.ValueType <> ValueTypeEnum.Text Then errorMessage = "'condition' argument is not text." : Return False
            ' Zero is refused for bx and by because the ratios n2/n1 and n1/n2 feed the beta
            ' factors below.
            If bx.Number = 0 Then errorMessage = "'bx' argument is zero." : Return False
            If bx.Number <> 0 AndAlso bx.Units Is Nothing Then errorMessage = "'bx' argument is unitless." : Return False
            If by.Number = 0 Then errorMessage = "'by' argument is zero." : Return False
            If by.Number <> 0 AndAlso by.Units Is Nothing Then errorMessage = "'by' argument is unitless." : Return False
            If d.Number <> 0 AndAlso d.Units Is Nothing Then errorMessage = "'d' argument is unitless." : Return False
            If P.Number <> 0 AndAlso P.Units Is Nothing Then errorMessage = "'P' argument is unitless." : Return False
            If Mx.Number <> 0 AndAlso Mx.Units Is Nothing Then errorMessage = "'Mx' argument is unitless." : Return False
            If My.Number <> 0 AndAlso My.Units Is Nothing Then errorMessage = "'My' argument is unitless." : Return False

            ' All lengths become plain Doubles in bx's units: n1 is bx, n2 is by converted and n3
            ' is d converted. P, Mx and My stay GeneralValues and are not converted here.
            Dim u As Units = bx.Units
            Dim n1 As Double = bx.Number
            Dim n2 As Double
            If Not Units.TryConvert(by.Number, by.Units, u, n2) _
                Then errorMessage = "'by' argument has incompatible units." : Return False
            Dim n3 As Double
            If Not Units.TryConvert(d.Number, d.Units, u, n3) _
                Then errorMessage = "'d' argument has incompatible units." : Return False
            ' For a square case (n1 = n2) each factor is 1 − 1/(1 + 2/3) = 0.4. Each rises toward
            ' 1 as the ratio inside its square root grows. They divide the section moduli, so a
            ' smaller beta gives a larger modulus and a lower bending term.
            Dim beta1 As Double = 1 - 1 / (1 + (2 / 3) * Math.Sqrt(n2 / n1))
            Dim beta2 As Double = 1 - 1 / (1 + (2 / 3) * Math.Sqrt(n1 / n2))

            Dim bc As Double
            Dim dc As Double
            Dim Ac As Double
            Dim Iyy As Double
            Dim Ixx As Double
            Dim WppX As Double
            Dim WppY As Double
            ' In every case, bc and dc are the perimeter side lengths: n1 and n2 are extended by
            ' n3 or by n3/2 depending on the case. Ac is total segment length times n3. Ixx and
            ' Iyy sum each segment's own b·h³/12 terms plus area × offset² shifts. WppX and WppY
            ' divide an inertia by half the relevant extent and then by the matching beta.
            Select Case condition.Text
                ' Corner has one segment of length bc and one of length dc, so Ac = (bc + dc)·n3.
                ' The offsets n3/4 and (n2 + n3)/2 or (n1 + n3)/2 position the two segments for
                ' each axis.
                Case "Corner"
                    bc = n1 + n3 / 2
                    dc = n2 + n3 / 2
                    Ac = (bc + dc) * n3
                    Dim Ixx1 As Double = dc ^ 3 * n3 / 12 + dc * n3 ^ 3 / 12
                    Ixx = Ixx1 + dc * n3 * (n3 / 4) ^ 2 + bc * n3 * ((n2 + n3) / 2) ^ 2
                    Dim Iyy1 As Double = bc ^ 3 * n3 / 12 + bc * n3 ^ 3 / 12
                    Iyy = Iyy1 + bc * n3 * (n3 / 4) ^ 2 + dc * n3 * ((n1 + n3) / 2) ^ 2
                    WppX = Ixx * 2 / beta1 / (n2 + n3)
                    WppY = Iyy * 2 / beta2 / (n1 + n3)
                ' EdgeX has one segment of length bc = n1 + n3 and two of length dc = n2 + n3/2,
                ' hence Ac = (bc + 2·dc)·n3. For WppY the extent is bc itself, so the factor 2/bc
                ' uses a lever arm of bc/2.
                Case "EdgeX"
                    bc = n1 + n3
                    dc = n2 + n3 / 2
                    Ac = (bc + 2 * dc) * n3
                    Dim Ixx12 As Double = 2 * (dc ^ 3 * n3 / 12 + dc * n3 ^ 3 / 12)
                    Ixx = Ixx12 + 2 * dc * n3 * (n3 / 4) ^ 2 + bc * n3 * ((n2 + n3) / 2) ^ 2
                    Iyy = bc ^ 3 * n3 / 12 + bc * n3 ^ 3 / 12 + 2 * dc * n3 * (bc / 2) ^ 2
                    WppX = Ixx * 2 / beta1 / (n2 + n3)
                    WppY = Iyy * 2 / beta2 / bc
                ' EdgeY mirrors EdgeX with the roles swapped: two segments of length bc = n1 +
                ' n3/2 and one of length dc = n2 + n3, with dc as the WppX extent.
                Case "EdgeY"
                    bc = n1 + n3 / 2
                    dc = n2 + n3
                    Ac = (2 * bc + dc) * n3
                    Ixx = dc ^ 3 * n3 / 12 + dc * n3 ^ 3 / 12 + 2 * bc * n3 * (dc / 2) ^ 2
                    Dim Iyy12 As Double = 2 * (bc ^ 3 * n3 / 12 + bc * n3 ^ 3 / 12)
                    Iyy = Iyy12 + 2 * bc * n3 * (n3 / 4) ^ 2 + dc * n3 * ((n1 + n3) / 2) ^ 2
                    WppX = Ixx * 2 / beta1 / dc
                    WppY = Iyy * 2 / beta2 / (n1 + n3)
                ' Interior closes the perimeter with two segments of each length. With n1 = n2 =
                ' 0.4 and n3 = 0.2: bc = dc = 0.6 and Ac = 2·1.2·0.2 = 0.48. Ixx = 2·(0.0036 +
                ' 0.0004 + 0.0108) = 0.0296, and WppX = 0.0296·2/0.4/0.6 ≈ 0.2467.
                Case "Interior"
                    bc = n1 + n3
                    dc = n2 + n3
                    Ac = 2 * (bc + dc) * n3
                    Ixx = 2 * (dc ^ 3 * n3 / 12 + dc * n3 ^ 3 / 12 + bc * n3 * (dc / 2) ^ 2)
                    Iyy = 2 * (bc ^ 3 * n3 / 12 + bc * n3 ^ 3 / 12 + dc * n3 * (bc / 2) ^ 2)
                    WppX = Ixx * 2 / beta1 / dc
                    WppY = Iyy * 2 / beta2 / bc
                ' Any other text fails before any value is built, so returnValue is not written.
                Case Else
                    errorMessage = "Invalid 'condition' argument: '" + condition.Text + "'." : Return False
            End Select

            Dim Ap As New GeneralValue
            Dim WppXV As New GeneralValue
            Dim WppYV As New GeneralValue
            ' Geometry is wrapped with u² and u³ so the divisions below yield unit-carrying
            ' stresses. With u in metres, Ap is in m² and both moduli are in m³.
            GeneralValue.SetNumberAndUnits(Ap, Ac, Units.GetUnitsRaisedToPower(u, 2))
            GeneralValue.SetNumberAndUnits(WppXV, WppX, Units.GetUnitsRaisedToPower(u, 3))
            GeneralValue.SetNumberAndUnits(WppYV, WppY, Units.GetUnitsRaisedToPower(u, 3))

            Dim stress1 As New GeneralValue
            Dim stress2 As New GeneralValue
            Dim stress3 As New GeneralValue
            ' Operate writes its own message into errorMessage, and that message is then prefixed
            ' with the stress term that failed.
            If Not GeneralValue.Operate(P, OperatorTypeEnum.DividedBy, Ap, stress1, errorMessage) Then errorMessage = "Error in stress due to axial force: " + errorMessage : Return False
            If Not GeneralValue.Operate(Mx, OperatorTypeEnum.DividedBy, WppXV, stress2, errorMessage) Then errorMessage = "Error in stress due to Mx: " + errorMessage : Return False
            If Not GeneralValue.Operate(My, OperatorTypeEnum.DividedBy, WppYV, stress3, errorMessage) Then errorMessage = "Error in stress due to My: " + errorMessage : Return False
            ' Magnitudes are taken so that opposite signs of P, Mx and My never cancel; the result
            ' is a sum of absolute contributions.
            stress1.Number = Math.Abs(stress1.Number)
            stress2.Number = Math.Abs(stress2.Number)
            stress3.Number = Math.Abs(stress3.Number)
            ' returnValue is both input and output in the next addition, so this addition must
            ' come first. It leaves returnValue holding the two bending terms before the axial
            ' term is added.
            If Not GeneralValue.Operate(stress2, OperatorTypeEnum.Plus, stress3, returnValue, errorMessage) Then errorMessage = "Error in adding stresses: " + errorMessage : Return False
            If Not GeneralValue.Operate(returnValue, OperatorTypeEnum.Plus, stress1, returnValue, errorMessage) Then errorMessage = "Error in adding stresses: " + errorMessage : Return False
            Return True

        End Function

        ''' <summary>
        ''' When replaceWith is Nothing the result is a Boolean telling whether the pattern matches
        ''' anywhere in the text. Otherwise every match is replaced and the result is the new text.
        ''' The pattern uses .NET regular expression syntax with default options, so replaceWith may
        ''' use substitutions such as $1.
        ''' </summary>
        Public Shared Function Regex(ByVal txt As GeneralValue, ByVal searchPtrn As GeneralValue, ByVal replaceWith As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If txt.ValueType <> ValueTypeEnum.Text Then errorMessage = "First argument must be text." : Return False
            If txt.Text = "" Then errorMessage = "First argument is blank text." : Return False
            If searchPtrn.ValueType <> ValueTypeEnum.Text Then errorMessage = "Second argument must be text." : Return False
            If searchPtrn.Text = "" Then errorMessage = "Second argument is blank text." : Return False

            Dim rgx As New System.Text.RegularExpressions.Regex(searchPtrn.Text)
            If replaceWith Is Nothing Then
                returnValue.Boolean = rgx.IsMatch(txt.Text)
            Else
                If replaceWith.ValueType <> ValueTypeEnum.Text Then errorMessage = "Third argument must be text." : Return False
                returnValue.Text = rgx.Replace(txt.Text, replaceWith.Text)
            End If
            Return True

        End Function

        ''' <summary>
        ''' Returns the last len characters of the text. length is rounded by CInt, which rounds
        ''' halves to even, so 2.5 gives 2 and 3.5 gives 4. A len equal to the text length returns
        ''' the whole text, and units on length are not checked.
        ''' </summary>
        Public Shared Function Right(ByVal txt As GeneralValue, ByVal length As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If txt.ValueType <> ValueTypeEnum.Text Then errorMessage = "First argument must be text." : Return False
            If length.ValueType <> ValueTypeEnum.Number Then errorMessage = "Second argument must be an integer." : Return False

            Dim len As Integer = CInt(length.Number)
            If len <= 0 OrElse len > txt.Text.Length Then
                errorMessage = "Second argument must be an integer greater than zero and less than the length of the text."
                Return False
            End If

            ' The start index is Length − len: for "abcdef" with len 2 this is Substring(4, 2),
            ' giving "ef".
            returnValue.Text = txt.Text.Substring(txt.Text.Length - len, len)
            Return True

        End Function

        ''' <summary>
        ''' Rotates a 2D vector about the origin. The angle is converted to radians from its own
        ''' units, so an angle of 90 in degrees becomes π/2. The vector's units vu are reattached to
        ''' every output component.
        ''' </summary>
        Public Shared Function Rotate(ByVal v As GeneralValue, ByVal angle As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            Dim vu As Units = Nothing
            Dim vector As Vector2d = Nothing

            If angle.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument to function 'rotate' must be a number representing the rotation angle."
                Return False
            End If
            Dim radians As Double = Units.Convert(angle.Number, angle.Units, Units.RadianUnits)

            ' ConvertToVector2d fills vector and the units vu, and its message is kept after the
            ' prefix.
            If Not GeneralValue.ConvertToVector2d(v, vector, vu, errorMessage) Then
                errorMessage = "Vector argument invalid: " + errorMessage
                Return False
            End If

            Vector2d.Rotate(vector, radians)

            ' The output keeps the input's orientation. An input with more than one row
            ' (ArrayRowBound > 0) comes back as a column of RowBound + 1 rows; anything else comes
            ' back as a single row.
            Dim isRowVector As Boolean = v.ArrayRowBound > 0
            If isRowVector Then
                Dim outArray As GeneralValue(,) = New GeneralValue(vector.RowBound, 0) {}
                For i As Integer = 0 To vector.RowBound
                    outArray(i, 0) = GeneralValue.GetNew(vector(i), vu)
                Next
                returnValue.Array = outArray
            Else
                Dim outArray As GeneralValue(,) = New GeneralValue(0, vector.RowBound) {}
                For j As Integer = 0 To vector.RowBound
                    outArray(0, j) = GeneralValue.GetNew(vector(j), vu)
                Next
                returnValue.Array = outArray
            End If
            Return True

        End Function

        ''' <summary>
        ''' Rotates point about center by angle, and the output carries the point's units pu.
        ''' center's coordinates are converted into pu before rotating, so a center given in mm and
        ''' a point in m refer to the same location.
        ''' </summary>
        Public Shared Function Rotate(ByVal point As GeneralValue, ByVal center As GeneralValue, ByVal angle As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim pu As Units = Nothing
            Dim cu As Units = Nothing
            Dim point1 As Vector2d = Nothing
            Dim center1 As Vector2d = Nothing
            Dim radians As Double = Units.Convert(angle.Number, angle.Units, Units.RadianUnits)

            If Not GeneralValue.ConvertToVector2d(point, point1, pu, errorMessage) Then
                errorMessage = "Point argument invalid: " + errorMessage
                Return False
            End If

            If Not GeneralValue.ConvertToVector2d(center, center1, cu, errorMessage) Then
                errorMessage = "Center point argument invalid: " + errorMessage
                Return False
            End If

            If angle.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Third argument to function 'rotate' must be a number representing the rotation angle."
                Return False
            End If
            ' Each TryConvert writes into the same element it reads, so after both calls center1
            ' is entirely in pu.
            If Not Units.TryConvert(center1(0), cu, pu, center1(0)) Then
                errorMessage = "Center and point arguments to function 'rotate' must have consistent units."
                Return False
            End If
            If Not Units.TryConvert(center1(1), cu, pu, center1(1)) Then
                errorMessage = "Center and point arguments to function 'rotate' must have consistent units."
                Return False
            End If

            Vector2d.Rotate(point1, center1, radians)
            Dim isRowVector As Boolean = point.ArrayRowBound > 0
            If isRowVector Then
                Dim outArray As GeneralValue(,) = New GeneralValue(point1.RowBound, 0) {}
                For i As Integer = 0 To point1.RowBound
                    outArray(i, 0) = GeneralValue.GetNew(point1(i), pu)
                Next
                returnValue.Array = outArray
            Else
                Dim outArray As GeneralValue(,) = New GeneralValue(0, point1.RowBound) {}
                For j As Integer = 0 To point1.RowBound
                    outArray(0, j) = GeneralValue.GetNew(point1(j), pu)
                Next
                returnValue.Array = outArray
            End If
            Return True


        End Function

        ''' <summary>
        ''' Quarter-turns a vector through Vector2d.Rotate90 with False as its second argument. The
        ''' output is rebuilt exactly as in Rotate, with vu on every component.
        ''' </summary>
        Public Shared Function Rotate90(ByVal v As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim vu As Units = Nothing
            Dim vector As Vector2d = Nothing

            If Not GeneralValue.ConvertToVector2d(v, vector, vu, errorMessage) Then
                errorMessage = "Vector argument invalid: " + errorMessage
                Return False
            End If

            Vector2d.Rotate90(vector, False)

            Dim isRowVector As Boolean = v.ArrayRowBound > 0
            If isRowVector Then
                Dim outArray As GeneralValue(,) = New GeneralValue(vector.RowBound, 0) {}
                For i As Integer = 0 To vector.RowBound
                    outArray(i, 0) = GeneralValue.GetNew(vector(i), vu)
                Next
                returnValue.Array = outArray
            Else
                Dim outArray As GeneralValue(,) = New GeneralValue(0, vector.RowBound) {}
                For j As Integer = 0 To vector.RowBound
                    outArray(0, j) = GeneralValue.GetNew(vector(j), vu)
                Next
                returnValue.Array = outArray
            End If
            Return True

        End Function

        ''' <summary>
        ''' Turns point about center by π/2 radians through the same Vector2d.Rotate overload as the
        ''' three-argument Rotate, after the same alignment of center into pu. Its unit error
        ''' message also names 'rotate'.
        ''' </summary>
        Public Shared Function Rotate90(ByVal point As GeneralValue, ByVal center As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim pu As Units = Nothing
            Dim cu As Units = Nothing
            Dim point1 As Vector2d = Nothing
            Dim center1 As Vector2d = Nothing

            If Not GeneralValue.ConvertToVector2d(point, point1, pu, errorMessage) Then
                errorMessage = "Point argument invalid: " + errorMessage
                Return False
            End If

            If Not GeneralValue.ConvertToVector2d(center, center1, cu, errorMessage) Then
                errorMessage = "Center point argument invalid: " + errorMessage
                Return False
            End If

            If Not Units.TryConvert(center1(0), cu, pu, center1(0)) Then
                errorMessage = "Center and point arguments to function 'rotate' must have consistent units."
                Return False
            End If
            If Not Units.TryConvert(center1(1), cu, pu, center1(1)) Then
                errorMessage = "Center and point arguments to function 'rotate' must have consistent units."
                Return False
            End If

            Vector2d.Rotate(point1, center1, Math.PI / 2)
            Dim isRowVector As Boolean = point.ArrayRowBound > 0
            If isRowVector Then
                Dim outArray As GeneralValue(,) = New GeneralValue(point1.RowBound, 0) {}
                For i As Integer = 0 To point1.RowBound
                    outArray(i, 0) = GeneralValue.GetNew(point1(i), pu)
                Next
                returnValue.Array = outArray
            Else
                Dim outArray As GeneralValue(,) = New GeneralValue(0, point1.RowBound) {}
                For j As Integer = 0 To point1.RowBound
                    outArray(0, j) = GeneralValue.GetNew(point1(j), pu)
                Next
                returnValue.Array = outArray
            End If
            Return True

        End Function

        ''' <summary>
        ''' rounding is optional and must be unitless; when it is omitted, roundingValue stays at
        ''' its default of 0. The mode text defaults to Standard. The only difference from RoundN's
        ''' call to GeneralValue.Round is the third argument, which is False here.
        ''' </summary>
        Public Shared Function Round(ByVal number As GeneralValue, ByVal rounding As GeneralValue, ByVal roundingType As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If number.ValueType <> ValueTypeEnum.Number Then errorMessage = "First argument must be a number." : Return False

            Dim roundingValue As Double
            If Not rounding Is Nothing Then
                If rounding.ValueType <> ValueTypeEnum.Number Then errorMessage = "Second argument must be a number." : Return False
                If Not rounding.Units Is Nothing Then errorMessage = "Second argument is expected to be unitless." : Return False
                roundingValue = rounding.Number
            End If

            Dim rndType As GeneralValue.RoundingTypeEnum = GeneralValue.RoundingTypeEnum.Standard
            If Not roundingType Is Nothing Then
                If roundingType.ValueType <> ValueTypeEnum.Text Then errorMessage = "Third argument is expected to be a key word (text)." : Return False
                ' Enum.TryParse without an ignore-case flag matches member names case-sensitively,
                ' and it also accepts numeric strings.
                If Not [Enum].TryParse(roundingType.Text, rndType) Then errorMessage = "Third argument '" + roundingType.Text + "' is not a valid key word." : Return False
            End If

            Return GeneralValue.Round(number, roundingValue, False, rndType, returnValue, errorMessage)

        End Function

        ''' <summary>
        ''' Unlike Round, rounding is required here, may carry units, and is passed to
        ''' GeneralValue.Round with True as the third argument.
        ''' </summary>
        Public Shared Function RoundN(ByVal number As GeneralValue, ByVal rounding As GeneralValue, ByVal roundingType As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If number.ValueType <> ValueTypeEnum.Number Then errorMessage = "First argument must be a number." : Return False
            Dim u As Units = number.Units

            Dim roundingValue As Double
            If rounding.ValueType <> ValueTypeEnum.Number Then errorMessage = "Second argument must be a number." : Return False
            ' rounding is converted into the number's units. A number of 1.234 m with a rounding
            ' of 5 mm therefore passes 0.005 as roundingValue.
            If Not Units.TryConvert(rounding.Number, rounding.Units, u, roundingValue) Then errorMessage = "Second argument must have units that are compatible with the first argument." : Return False

            Dim rndType As GeneralValue.RoundingTypeEnum = GeneralValue.RoundingTypeEnum.Standard
            If Not roundingType Is Nothing Then
                If roundingType.ValueType <> ValueTypeEnum.Text Then errorMessage = "Third argument is expected to be a key word (text)." : Return False
                If Not [Enum].TryParse(roundingType.Text, rndType) Then errorMessage = "Third argument '" + roundingType.Text + "' is not a valid key word." : Return False
            End If

            Return GeneralValue.Round(number, roundingValue, True, rndType, returnValue, errorMessage)

        End Function

        ''' <summary>
        ''' Pairs x and y values from two same-shaped one-dimensional arrays and converts each into
        ''' the units of the first unit-bearing element of its array. It then merges neighbouring
        ''' entries whose x lies within fuzz of the first x of their group. The result has one row
        ''' per group, holding the mean x and the mean y.
        ''' </summary>
        Public Shared Function RunningAvg(ByVal XDataValues As GeneralValue, ByVal YDataValues As GeneralValue, ByVal fuzz As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If fuzz.ValueType <> ValueTypeEnum.Number Then errorMessage = "'Fuzz' argument must be a number." : Return False
            If Not XDataValues.ValueType = ValueTypeEnum.Array Then errorMessage = "'XDataValues' argument must be an array." : Return False
            If Not YDataValues.ValueType = ValueTypeEnum.Array Then errorMessage = "'YDataValues' argument must be an array." : Return False
            If XDataValues.ArrayRowBound <> YDataValues.ArrayRowBound OrElse XDataValues.ArrayColumnBound <> YDataValues.ArrayColumnBound Then errorMessage = "'XDataValues' and 'YDataValues' arguments must be arrays of the same length." : Return False
            ' Both bounds above zero means a 2D array, which is refused; a single row or a single
            ' column is accepted.
            If XDataValues.ArrayRowBound > 0 AndAlso XDataValues.ArrayColumnBound > 0 Then errorMessage = "'XDataValues' and 'YDataValues' arguments must be single-dimension arrays." : Return False

            Dim xu As Units = Nothing
            Dim yu As Units = Nothing
            Dim bound As Integer
            Dim vertical As Boolean
            ' A row array (column bound above zero) is read along its columns. Anything else,
            ' including a single element, is read down its rows.
            If XDataValues.ArrayColumnBound > 0 Then
                bound = XDataValues.ArrayColumnBound
                vertical = False
            Else
                bound = XDataValues.ArrayRowBound
                vertical = True
            End If
            Dim unt As Double
            Dim counter As Integer
            Dim sum As GeneralValue
            Dim xVal As Double
            Dim xGenVal As GeneralValue
            Dim xVals As New List(Of Double)
            Dim yVal As Double
            Dim yGenVal As GeneralValue
            Dim yVals As New List(Of Double)
            For i As Integer = 0 To bound
                If vertical Then
                    xGenVal = XDataValues(i, 0)
                Else
                    xGenVal = XDataValues(0, i)
                End If
                If xGenVal.ValueType <> ValueTypeEnum.Number Then errorMessage = "XDataValues argument must be a numeric array." : Return False
                ' xu is set by the first x that has units, and every x is converted into it, so 1
                ' m and 200 mm are stored as 1 and 0.2. yu works the same way for y.
                If xu Is Nothing AndAlso xGenVal.Units IsNot Nothing Then xu = xGenVal.Units
                If Not Units.TryConvert(xGenVal.Number, xGenVal.Units, xu, xVal) _
                    Then errorMessage = "The units of the 'XDataValues' arguments are not all compatible." : Return False
                xVals.Add(xVal, False)
                If vertical Then
                    yGenVal = YDataValues(i, 0)
                Else
                    yGenVal = YDataValues(0, i)
                End If
                If yGenVal.ValueType <> ValueTypeEnum.Number Then errorMessage = "YDataValues argument must be a numeric array." : Return False
                If yu Is Nothing AndAlso yGenVal.Units IsNot Nothing Then yu = yGenVal.Units
                If Not Units.TryConvert(yGenVal.Number, yGenVal.Units, yu, yVal) _
                    Then errorMessage = "The units of the 'YDataValues' arguments are not all compatible." : Return False
                yVals.Add(yVal, False)
            Next
            ' SortStacked is called on xVals with yVals passed alongside. The grouping loop then
            ' reads both lists by the same index, in their resulting order.
            xVals.SortStacked(CType(yVals, IList))

            Dim xOutVals As New List(Of GeneralValue)
            Dim yOutVals As New List(Of GeneralValue)

            Dim unFuzz As Double
            ' fuzz is made positive and converted into xu, so the comparison below is in the same
            ' units as the stored x values.
            If Not Units.TryConvert(Math.Abs(fuzz.Number), fuzz.Units, xu, unFuzz) Then errorMessage = "The units of the 'Fuzz' value not compatible with the 'XDataValues' argument." : Return False
            ' Groups are anchored on unt, the first x of the current group, not on a running mean,
            ' and the test is strict. With x = 1.0, 1.05, 1.12, 2.0 and fuzz 0.1, 1.05 joins 1.0,
            ' and 1.12 closes that group at a mean of 1.025. Then 1.12 and 2.0 each stand alone,
            ' giving three rows.
            For i As Integer = 0 To bound
                If counter = 0 Then
                    unt = xVals(i)
                    xVal = xVals(i)
                    yVal = yVals(i)
                    counter = 1
                ElseIf Math.Abs(xVals(i) - unt) < unFuzz Then
                    xVal += xVals(i)
                    yVal += yVals(i)
                    counter += 1
                Else
                    ' Closing a group divides the summed x and y by counter and stores the results
                    ' with their array units. The current entry then starts the next group.
                    sum = New GeneralValue
                    GeneralValue.SetNumberAndUnits(sum, xVal / counter, xu)
                    xOutVals.Add(sum, False)
                    sum = New GeneralValue
                    GeneralValue.SetNumberAndUnits(sum, yVal / counter, yu)
                    yOutVals.Add(sum, False)
                    unt = xVals(i)
                    xVal = xVals(i)
                    yVal = yVals(i)
                    counter = 1
                End If
            Next
            ' The last open group is only written here, after the loop.
            If counter > 0 Then
                sum = New GeneralValue
                GeneralValue.SetNumberAndUnits(sum, xVal / counter, xu)
                xOutVals.Add(sum, False)
                sum = New GeneralValue
                GeneralValue.SetNumberAndUnits(sum, yVal / counter, yu)
                yOutVals.Add(sum, False)
            End If

            ' The result is N rows by 2 columns for N groups: column 0 holds mean x and column 1
            ' holds mean y.
            Dim outputArray(xOutVals.Count - 1, 1) As GeneralValue
            For i As Integer = 0 To xOutVals.Count - 1
                outputArray(i, 0) = xOutVals(i)
                outputArray(i, 1) = yOutVals(i)
            Next
            returnValue.Array = outputArray
            Return True

        End Function

        ''' <summary>
        ''' Splits only on the first character of separator, since CChar keeps just that character,
        ''' and returns a column with one row per piece. String.Split always yields at least one
        ''' piece, and adjacent separators give empty text elements, so "a,,b" gives three rows.
        ''' </summary>
        Public Shared Function Split(ByVal txt As GeneralValue, ByVal separator As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            If txt.ValueType <> ValueTypeEnum.Text Then errorMessage = "First argument must be text." : Return False
            If separator.ValueType <> ValueTypeEnum.Text Then errorMessage = "Second argument must be text." : Return False
            Dim txt1 As String = txt.Text
            Dim textArry() As String = txt1.Split(CChar(separator.Text))
            Dim returnValues(textArry.Length - 1, 0) As GeneralValue
            ' For an n×1 array Length equals n, so this loop visits each row once.
            For i As Integer = 0 To returnValues.Length - 1
                returnValues(i, 0) = GeneralValue.GetNew(textArry(i))
            Next
            returnValue.Array = returnValues
            Return True
        End Function

        ''' <summary>
        ''' values may mix scalars and arrays. StdDevValue and StdDevArray fold every scalar into
        ''' one count and two sums passed ByRef. The shared reset flag lets only the very first
        ''' scalar initialise the sums and set u.
        ''' </summary>
        Public Shared Function StdDev(ByVal values() As GeneralValue, ByVal useLn As Boolean, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim cnt As Integer
            Dim reset As Boolean = True
            Dim sum1 As Double
            Dim sum2 As Double
            Dim u As Units = Nothing
            For Each v As GeneralValue In values
                If Not StdDevValue(v, reset, sum1, sum2, cnt, u, useLn, errorMessage) Then Return False
            Next
            ' This is the sample standard deviation from running sums, sqrt((n·Σx² − (Σx)²) /
            ' (n·(n − 1))). For 2, 4 and 6: Σx² = 56, Σx = 12 and n = 3, so (168 − 144) / 3 / 2 =
            ' 4 and the result is 2. With one value or none this is a zero-by-zero Double
            ' division, which yields NaN rather than an error. The result takes u, the units of
            ' the first value, except with useLn, where it is unitless.
            GeneralValue.SetNumberAndUnits(returnValue, Math.Sqrt((cnt * sum1 - sum2 ^ 2) / cnt / (cnt - 1)), If(useLn, Nothing, u))
            Return True
        End Function
        ''' <summary>
        ''' Adds one scalar to the sums, or hands an array to StdDevArray. sum1 collects squares and
        ''' sum2 the plain values, or their natural logs with useLn. The first scalar sets u and
        ''' assigns rather than adds, so the caller's sums need no zeroing. Each later scalar is
        ''' converted into u first, so 1 m followed by 50 cm contributes 1 and 0.5.
        ''' </summary>
        Private Shared Function StdDevValue(ByVal val As GeneralValue, ByRef reset As Boolean, ByRef sum1 As Double, ByRef sum2 As Double, ByRef cnt As Integer, ByRef u As Units, ByVal useLn As Boolean, ByRef errorMessage As String) As Boolean
            If val.ValueType = ValueTypeEnum.Array Then
                If Not StdDevArray(val, reset, sum1, sum2, cnt, u, useLn, errorMessage) Then Return False
            Else
                If val.ValueType <> ValueTypeEnum.Number Then errorMessage = "Non-numeric value." : Return False
                If reset Then
                    u = val.Units
                    ' The first value is logged in its own units; later values are logged after
                    ' conversion into u. Any value at or below zero fails.
                    If useLn Then
                        If val.Number <= 0 Then errorMessage = "Natural logarithm not defined for number (" + val.Number.ToString + ")." : Return False
                        sum1 = Math.Log(val.Number) ^ 2
                        sum2 = Math.Log(val.Number)
                    Else
                        sum1 = val.Number ^ 2
                        sum2 = val.Number
                    End If
                    reset = False
                Else
                    Dim unt As Double
                    If Not Units.TryConvert(val.Number, val.Units, u, unt) Then errorMessage = "Incompatible units." : Return False
                    If useLn Then
                        If unt <= 0 Then errorMessage = "Natural logarithm not defined for number (" + unt.ToString + ")." : Return False
                        sum1 += Math.Log(unt) ^ 2
                        sum2 += Math.Log(unt)
                    Else
                        sum1 += unt ^ 2
                        sum2 += unt
                    End If
                End If
                ' cnt counts scalars only; an array contributes through each of its elements.
                cnt += 1
            End If
            Return True
        End Function

        ''' <summary>
        ''' Walks the elements given by GeneralValue.GetArrayEnumerator and recurses into nested
        ''' arrays, so scalars at any depth are counted. The first failure stops the walk and passes
        ''' its message back unchanged.
        ''' </summary>
        Private Shared Function StdDevArray(ByVal arrayVal As GeneralValue, ByRef reset As Boolean, ByRef sum1 As Double, ByRef sum2 As Double, ByRef cnt As Integer, ByRef u As Units, ByVal useLn As Boolean, ByRef errorMessage As String) As Boolean
            Dim enmtr As IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)
            While enmtr.MoveNext
                Dim val As GeneralValue = CType(enmtr.Current, GeneralValue)
                If val.ValueType = ValueTypeEnum.Array Then
                    If Not StdDevArray(val, reset, sum1, sum2, cnt, u, useLn, errorMessage) Then Return False
                Else
                    If Not StdDevValue(val, reset, sum1, sum2, cnt, u, useLn, errorMessage) Then Return False
                End If
            End While
            Return True
        End Function

    End Class

End Class
End Namespace
