' Implements a set of expression functions that work on GeneralValue arguments: the area between
' two sampled curves, a recursive average, fixed-table lookups by an integer size, the closest
' point, a point-in-polygon test, a cross product, a ratio check and a determinant. Each function
' writes its result into the ByRef returnValue and returns True, or sets errorMessage and returns
' False. The result is written only at the end, after all checks have passed. Units follow one
' pattern: the first value that carries units sets the reference, and later values are converted
' to it with Units.TryConvert, where a failed conversion becomes an error. The numeric work is
' handed to Math1, Vector2d and Matrix, and arrays are read by (row, column) index, with
' ArrayRowBound and ArrayColumnBound being zero-based upper indices.
Option Strict Off
Option Explicit On
Option Infer Off

Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices
Imports Arebis.Extensions
Imports Arebis.TypeUnits

Namespace MathExpressions
Partial Public Class FunctionManager

  Partial Private Class FunctionsGeneralValue
    ''' <summary>
    ''' Reads two curves (xValues0/yValues0 and xValues1/yValues1) into plain Double arrays in
    ''' common units, then passes them to Math1.AreaBtwn. When both xmin and xmax are given, the
    ''' limited overload is used. The result's units are built from the x and y units.
    ''' </summary>
    Public Shared Function AreaBtwn(ByVal xValues0 As GeneralValue, _
                ByVal yValues0 As GeneralValue, _
                ByVal xValues1 As GeneralValue, _
                ByVal yValues1 As GeneralValue, _
                ByVal xmin As GeneralValue, _
                ByVal xmax As GeneralValue, _
                ByRef returnValue As GeneralValue, _
                ByRef errorMessage As String) As Boolean
      ' Validation:
      If xValues0.ValueType <> ValueTypeEnum.Array Then errorMessage = "'xValues0' argument must be an array." : Return False
      If yValues0.ValueType <> ValueTypeEnum.Array Then errorMessage = "'yValues0' argument must be an array." : Return False
      If xValues1.ValueType <> ValueTypeEnum.Array Then errorMessage = "'xValues1' argument must be an array." : Return False
      If yValues1.ValueType <> ValueTypeEnum.Array Then errorMessage = "'yValues1' argument must be an array." : Return False
      ' Each x array must match its y array in both bounds, but the two curves may have different
      ' lengths.
      If xValues0.ArrayRowBound <> yValues0.ArrayRowBound OrElse xValues0.ArrayColumnBound <> yValues0.ArrayColumnBound Then errorMessage = "'xValues0' and 'yValues0' arguments must be arrays of the same length." : Return False
      If xValues1.ArrayRowBound <> yValues1.ArrayRowBound OrElse xValues1.ArrayColumnBound <> yValues1.ArrayColumnBound Then errorMessage = "'xValues1' and 'yValues1' arguments must be arrays of the same length." : Return False
      ' Only one of the two bounds may exceed zero. A 1x5 row (bounds 0,4) or a 5x1 column (bounds
      ' 4,0) passes, but a 2x3 table is rejected.
      If xValues0.ArrayRowBound > 0 AndAlso xValues0.ArrayColumnBound > 0 Then errorMessage = "'xValues0' and 'yValues0' arguments must be single-dimension arrays." : Return False
      If xValues1.ArrayRowBound > 0 AndAlso xValues1.ArrayColumnBound > 0 Then errorMessage = "'xValues1' and 'yValues1' arguments must be single-dimension arrays." : Return False

      ' Get arrays:
      Dim lengthIsCol As Boolean
      Dim length As Integer
      Dim unitsX As Units = Nothing
      Dim unitsY As Units = Nothing
      Dim gvX As GeneralValue
      Dim gvY As GeneralValue
      ' Here, length is the last index, not the element count. A row uses the column bound and is
      ' read as (0,i), and a column is read as (i,0).
      If xValues0.ArrayColumnBound > 0 Then
        length = xValues0.ArrayColumnBound
        lengthIsCol = False : Else
        length = xValues0.ArrayRowBound
        lengthIsCol = True
      End If
      ' VB array bounds are upper indices, so New Double(length) holds length+1 values, which
      ' matches the inclusive loop below.
      Dim xvalues0Doubles As Double() = New Double(CInt(length)) {}
      Dim yvalues0Doubles As Double() = New Double(CInt(length)) {}
      Dim i As Integer = 0
      Do Until i > length
        If lengthIsCol Then gvX = xValues0(i, 0) : gvY = yValues0(i, 0) : Else gvX = xValues0(0, i) : gvY = yValues0(0, i)
        ' The first element that has units fixes unitsX or unitsY. Elements read before that are
        ' copied as they are, and every later element is converted to those units.
        If unitsX Is Nothing AndAlso gvX.Units IsNot Nothing Then unitsX = gvX.Units
        If unitsY Is Nothing AndAlso gvY.Units IsNot Nothing Then unitsY = gvY.Units
        If gvX.ValueType <> ValueTypeEnum.Number Then errorMessage = "'xValues0' argument must be a numeric array." : Return False
        If gvY.ValueType <> ValueTypeEnum.Number Then errorMessage = "'yValues0' argument must be a numeric array." : Return False
        ' The converted value goes straight into its slot. For example, with unitsX set from a
        ' first value in m, a later 50 cm should land as 0.5.
        If Not Units.TryConvert(gvX.Number, gvX.Units, unitsX, xvalues0Doubles(i)) Then
          errorMessage = "The units of the 'xValues0' are not compatible."
          Return False
        End If
        If Not Units.TryConvert(gvY.Number, gvY.Units, unitsY, yvalues0Doubles(i)) Then
          errorMessage = "The units of the 'yValues0' are not compatible."
          Return False
        End If
        i += 1
      Loop

      ' The second curve reuses unitsX and unitsY from the first. Both curves therefore end up in
      ' the same units, and units set by curve 0 take priority.
      If xValues1.ArrayColumnBound > 0 Then
        length = xValues1.ArrayColumnBound
        lengthIsCol = False : Else
        length = xValues1.ArrayRowBound
        lengthIsCol = True
      End If
      Dim xvalues1Doubles As Double() = New Double(CInt(length)) {}
      Dim yvalues1Doubles As Double() = New Double(CInt(length)) {}
      i = 0
      Do Until i > length
        If lengthIsCol Then gvX = xValues1(i, 0) : gvY = yValues1(i, 0) : Else gvX = xValues1(0, i) : gvY = yValues1(0, i)
        If unitsX Is Nothing AndAlso gvX.Units IsNot Nothing Then unitsX = gvX.Units
        If unitsY Is Nothing AndAlso gvY.Units IsNot Nothing Then unitsY = gvY.Units
        If gvX.ValueType <> ValueTypeEnum.Number Then errorMessage = "'xValues1' argument must be a numeric array." : Return False
        If gvY.ValueType <> ValueTypeEnum.Number Then errorMessage = "'yValues1' argument must be a numeric array." : Return False
        If Not Units.TryConvert(gvX.Number, gvX.Units, unitsX, xvalues1Doubles(i)) Then
          errorMessage = "The units of the 'xValues1' are not compatible."
          Return False
        End If
        If Not Units.TryConvert(gvY.Number, gvY.Units, unitsY, yvalues1Doubles(i)) Then
          errorMessage = "The units of the 'yValues1' are not compatible."
          Return False
        End If
        i += 1
      Loop

      ' The limits are used only when both are supplied. If just one is given, it is ignored and
      ' the whole-range overload runs instead.
      If xmin IsNot Nothing AndAlso xmax IsNot Nothing Then
        ' Both xmin and xmax were specified.
        Dim xminDouble As Double
        Dim xmaxDouble As Double
        ' When the curves carry no x units, the limits can still set unitsX. That choice then
        ' feeds into the result's units.
        If unitsX Is Nothing AndAlso xmin.Units IsNot Nothing Then unitsX = xmin.Units
        If Not Units.TryConvert(xmin.Number, xmin.Units, unitsX, xminDouble) Then
          errorMessage = "The units of the 'xmin' are not compatible."
          Return False
        End If
        If unitsX Is Nothing AndAlso xmax.Units IsNot Nothing Then unitsX = xmax.Units
        If Not Units.TryConvert(xmax.Number, xmax.Units, unitsX, xmaxDouble) Then
          errorMessage = "The units of the 'xmax' are not compatible."
          Return False
        End If

        ' If only one axis has units, the area takes that axis's units unchanged, with factor 1.
        ' If neither axis has units, the result has no units.
        Dim _areaUnits As Units = Nothing
        Dim _area As Double = 1.0
        If unitsX Is Nothing Then
          _areaUnits = unitsY
        ElseIf unitsY Is Nothing Then
          _areaUnits = unitsX
        Else
          ' Units.Combine fills in both the combined units and a factor in _area. The raw area
          ' from Math1 is multiplied by that factor.
          Units.Combine(unitsX, unitsY, _areaUnits, _area)
        End If

        Call GeneralValue.SetNumberAndUnits(returnValue, _area * Math1.AreaBtwn(xvalues0Doubles, _
                                                                  yvalues0Doubles, _
                                                                  xvalues1Doubles, _
                                                                  yvalues1Doubles, _
                                                                  xminDouble, _
                                                                  xmaxDouble),
                                            _areaUnits)
      Else
        Dim _areaUnits As Units = Nothing
        Dim _area As Double = 1.0
        If unitsX Is Nothing Then
          _areaUnits = unitsY
        ElseIf unitsY Is Nothing Then
          _areaUnits = unitsX
        Else
          Units.Combine(unitsX, unitsY, _areaUnits, _area)
        End If

        Call GeneralValue.SetNumberAndUnits(returnValue, _area * Math1.AreaBtwn(xvalues0Doubles, _
                                                                  yvalues0Doubles, _
                                                                  xvalues1Doubles, _
                                                                  yvalues1Doubles),
                                            _areaUnits)
      End If

      Return True
    End Function


    ''' <summary>
    ''' Averages every number in values, including numbers inside nested arrays at any depth. All
    ''' numbers are expressed in the units of the first value that has units. For example, 2 m and
    ''' 300 cm give a sum of 5, a count of 2 and a result of 2.5 m.
    ''' </summary>
    Public Shared Function Avg(ByVal values As GeneralValue(), _
                               ByRef returnValue As GeneralValue, _
                               ByRef errorMessage As String) As Boolean
      Dim reset As Boolean ' To detect if the 'sum' variable still needs to be initialized.
      Dim count As Integer ' Total of summed values.
      Dim sum As Double ' Total sum of values.
      Dim valueUnits As Units = Nothing

      ' Parse the arguments to calculate sum, count, etc:
      reset = True
      For Each value As GeneralValue In values
        If Not AvgSingle(value, reset, sum, count, valueUnits, errorMessage) Then Return False
      Next

      ' Calculate and set the output value:
      GeneralValue.SetNumberAndUnits(returnValue, sum / count, valueUnits)
      Return True
    End Function

    ''' <summary>
    ''' Adds one value to the running sum and count. An array is handed to AvgArray, and a number is
    ''' converted to u and counted. Any other value type stops the whole average.
    ''' </summary>
    Private Shared Function AvgSingle(ByVal val As GeneralValue, _
                                      ByRef reset As Boolean, _
                                      ByRef sum As Double, _
                                      ByRef cnt As Integer, _
                                      ByRef u As Units, _
                                      ByRef errorMessage As String) As Boolean

      Dim doubleValue As Double

      If val.ValueType = ValueTypeEnum.Array Then

        If Not AvgArray(val, reset, sum, cnt, u, errorMessage) Then Return False

      Else
        If val.ValueType <> ValueTypeEnum.Number Then errorMessage = "Non-numeric value." : Return False

        ' The reference units are set lazily. Numbers seen before the first one with units are
        ' summed as plain numbers.
        If u Is Nothing AndAlso val.Units IsNot Nothing Then u = val.Units
        If Not Units.TryConvert(val.Number, val.Units, u, doubleValue) Then
          errorMessage = "Incompatible units."
          Return False
        End If
        ' The first number starts the sum and clears reset, so later calls, including ones from
        ' nested arrays, only add.
        If reset Then
          sum = doubleValue
          reset = False
        Else
          sum += doubleValue
        End If

        cnt += 1

      End If

      Return True
    End Function
    ''' <summary>
    ''' Walks every element of an array through GeneralValue.GetArrayEnumerator and feeds each one
    ''' back into the same sum, count and units. An error in any element ends the walk.
    ''' </summary>
    Private Shared Function AvgArray(ByVal arrayVal As GeneralValue, _
                                     ByRef reset As Boolean, _
                                     ByRef sum As Double, _
                                     ByRef cnt As Integer, _
                                     ByRef u As Units, _
                                     ByRef errorMessage As String) As Boolean

      Dim enumerator As Collections.IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)

      While enumerator.MoveNext
        Dim nestedValue As GeneralValue = enumerator.Current

        ' Nested arrays recurse directly, so there is no depth limit beyond the call stack.
        If nestedValue.ValueType = ValueTypeEnum.Array Then

          If Not AvgArray(nestedValue, reset, sum, cnt, u, errorMessage) Then Return False

        Else

          If Not AvgSingle(nestedValue, reset, sum, cnt, u, errorMessage) Then Return False

        End If
      End While

      Return True
    End Function

    ''' <summary>
    ''' Maps an integer size to a fixed area in in2 from a lookup table.
    ''' </summary>
    Public Shared Function BarArea(ByVal barSize As GeneralValue, _
                                   ByRef returnValue As GeneralValue, _
                                   ByRef errorMessage As String) As Boolean
      If barSize.ValueType <> ValueTypeEnum.Number Then errorMessage = "Bar size not numeric." : Return False
      ' The value must be a whole number. For example, 4.0 passes and 4.5 is rejected.
      If barSize.Number <> Math.Truncate(barSize.Number) Then errorMessage = "Bar size not integer." : Return False

      Dim result As Double
      ' A whole number outside the Integer range makes CInt throw instead of returning an error
      ' message.
      Select Case CInt(barSize.Number)
        Case 3 : result = 0.11
        Case 4 : result = 0.2
        Case 5 : result = 0.31
        Case 6 : result = 0.44
        Case 7 : result = 0.6
        Case 8 : result = 0.79
        Case 9 : result = 1.0
        Case 10 : result = 1.27
        Case 11 : result = 1.56
        Case 14 : result = 2.25
        Case 18 : result = 4.0
        ' Sizes not in the table still succeed, with a result of 0 in in2 rather than an error.
        Case Else : result = 0.0
      End Select

      GeneralValue.SetNumberAndUnits(returnValue, result, Units.GetUnits("in2"))
      Return True
    End Function

    ''' <summary>
    ''' Maps an integer size to a fixed diameter in inches, using the same validation and the same 0
    ''' for unknown sizes as BarArea.
    ''' </summary>
    Public Shared Function BarDia(ByVal barSize As GeneralValue, _
                                  ByRef returnValue As GeneralValue, _
                                  ByRef errorMessage As String) As Boolean
      If barSize.ValueType <> ValueTypeEnum.Number Then errorMessage = "Bar size not numeric." : Return False
      If barSize.Number <> Math.Truncate(barSize.Number) Then errorMessage = "Bar size not integer." : Return False

      Dim result As Double
      Select Case CInt(barSize.Number)
        Case 3 : result = 0.375
        Case 4 : result = 0.5
        Case 5 : result = 0.625
        Case 6 : result = 0.75
        Case 7 : result = 0.875
        Case 8 : result = 1.0
        Case 9 : result = 1.128
        Case 10 : result = 1.27
        Case 11 : result = 1.41
        Case 14 : result = 1.693
        Case 18 : result = 2.257
        Case Else : result = 0.0
      End Select

      GeneralValue.SetNumberAndUnits(returnValue, result, Units.GetUnits("in"))
      Return True
    End Function

    ''' <summary>
    ''' Finds the candidate nearest to point and returns it as a 1x2 array in the point's units.
    ''' Candidates may be given as a two-row or two-column table of numbers, as a pair of nested x
    ''' and y arrays, or as a single row or column of point values.
    ''' </summary>
    Public Shared Function ClosestPoint(ByVal point As GeneralValue, _
                                        ByVal points As GeneralValue, _
                                        ByRef returnValue As GeneralValue, _
                                        ByRef errorMessage As String) As Boolean
      Dim result(0, 1) As GeneralValue

      Dim p As Vector2d = Nothing ' The point.
      Dim ps As List(Of Vector2d) ' The candidate points.
      Dim pclosest As Vector2d ' The closest point of the candidates to the 'point'.
      Dim pUnits As Units = Nothing  ' The units of the point, as a Units object.

      ' The units of point become the target for every candidate coordinate, so all distances are
      ' compared in one unit system.
      If Not GeneralValue.ConvertToVector2d(point, p, pUnits, errorMessage) Then errorMessage = "Point argument invalid: " & errorMessage : Return False
      If points.ValueType <> ValueTypeEnum.Array Then errorMessage = "Second argument is expected to be an array of 2d points." : Return False

      ' Convert the points to 2d to give them to closest method:
      ps = New List(Of Vector2d)(New Vector2d() {})
      Dim a0 As VectorBase : a0 = Nothing
      Dim aUnits0 As Units : aUnits0 = Nothing
      ' Shape 1 is a table with two rows or two columns and at least two points. For example,
      ' bounds (4,1) is five points stored as rows.
      If points.ArrayColumnBound = 1 AndAlso points.ArrayRowBound > 0 OrElse points.ArrayRowBound = 1 AndAlso points.ArrayColumnBound > 0 Then
        ' When there are exactly two columns, each row is a point. Otherwise there are exactly two
        ' rows and each column is a point. A 2x2 table is read as rows.
        Dim vertical As Boolean = points.ArrayColumnBound = 1
        Dim length As Integer : If vertical Then length = points.ArrayRowBound Else length = points.ArrayColumnBound
        For index As Integer = 0 To length
          a0 = New Vector2d()
          Dim a0Gv As GeneralValue : If vertical Then a0Gv = points(index, 0) Else a0Gv = points(0, index)
          If a0Gv.ValueType <> ValueTypeEnum.Number Then errorMessage = "One of the points is has a non-numeric component: '" + a0Gv.ToString + "'." : Return False
          ' The converted coordinate is written straight into the vector's component 0. Component
          ' 1 is filled the same way below.
          If Not Units.TryConvert(a0Gv.Number, a0Gv.Units, pUnits, a0(0)) Then errorMessage = "One of the points has incompatible units with those of the 'point' argument." : Return False
          Dim a1Gv As GeneralValue : If vertical Then a1Gv = points(index, 1) Else a1Gv = points(1, index)
          If a1Gv.ValueType <> ValueTypeEnum.Number Then errorMessage = "One of the points is has a non-numeric component: '" + a1Gv.ToString + "'." : Return False
          If Not Units.TryConvert(a1Gv.Number, a1Gv.Units, pUnits, a0(1)) Then errorMessage = "One of the points has incompatible units with those of the 'point' argument." : Return False
          ps.Add(a0, False)
        Next
      ElseIf points.ArrayColumnBound = 1 AndAlso points.ArrayRowBound = 0 OrElse points.ArrayRowBound = 1 AndAlso points.ArrayColumnBound = 0 Then
        Dim vertaical As Boolean = points.ArrayColumnBound = 1
        Dim a0Gv, a1Gv0 As GeneralValue
        a0Gv = points(0, 0) : If vertaical Then a1Gv0 = points(0, 1) Else a1Gv0 = points(1, 0)
        If a0Gv.ValueType <> ValueTypeEnum.Array Then errorMessage = "The points argument is invalid: two values are supplied within an array, but the first one is not a nested array." : Return False
        If a1Gv0.ValueType <> ValueTypeEnum.Array Then errorMessage = "The points argument is invalid: two values are supplied within an array, but the second one is not a nested array." : Return False
        ' Equal lengths keep the two enumerators in step. The i-th x value pairs with the i-th y
        ' value.
        If a0Gv.ArrayLength <> a1Gv0.ArrayLength Then errorMessage = "The points argument is invalid: two arrays are supplied, but they have different numbers of entries" : Return False
        Dim enumerator0 As Collections.IEnumerator = GeneralValue.GetArrayEnumerator(a0Gv)
        Dim enumerator1 As Collections.IEnumerator = GeneralValue.GetArrayEnumerator(a1Gv0)
        Do While enumerator0.MoveNext
          a0 = New Vector2d()
          a0Gv = CType(enumerator0.Current, GeneralValue)
          If a0Gv.ValueType <> ValueTypeEnum.Number Then errorMessage = "One of the points is has a non-numeric component: '" + a0Gv.ToString + "'." : Return False
          If Not Units.TryConvert(a0Gv.Number, a0Gv.Units, pUnits, a0(0)) Then errorMessage = "One of the points has incompatible units with those of the 'point' argument." : Return False
          ' The y enumerator is advanced once for each x value instead of having its own loop.
          enumerator1.MoveNext()
          a1Gv0 = CType(enumerator1.Current, GeneralValue)
          If a1Gv0.ValueType <> ValueTypeEnum.Number Then errorMessage = "One of the points is has a non-numeric component: '" + a1Gv0.ToString + "'." : Return False
          If Not Units.TryConvert(a1Gv0.Number, a1Gv0.Units, pUnits, a0(1)) Then errorMessage = "One of the points has incompatible units with those of the 'point' argument." : Return False
          ps.Add(a0, False)
        Loop
      ElseIf points.ArrayColumnBound = 0 OrElse points.ArrayRowBound = 0 Then
        ' Try to interpret as array of points:
        Dim enumerator As Collections.IEnumerator = GeneralValue.GetArrayEnumerator(points)
        Do While enumerator.MoveNext
          If Not GeneralValue.ConvertToVector(enumerator.Current, a0, aUnits0, errorMessage) Then errorMessage = "Points argument invalid: " & errorMessage : Return False
          ' ConvertToVector may return a vector of any size. Only 2d vectors are accepted, and
          ' their components are then converted from their own units to pUnits.
          If Not GetType(Vector2d).IsAssignableFrom(a0.GetType) Then errorMessage = "One of the points is not a 2d point: '" + a0.ToString + "'." : Return False
          If Not Units.TryConvert(DirectCast(a0, VectorBase)(0), aUnits0, pUnits, a0(0)) _
            OrElse Not Units.TryConvert(DirectCast(a0, VectorBase)(1), aUnits0, pUnits, a0(1)) _
            Then errorMessage = "One of the points has incompatible units with those of the 'point' argument." : Return False
          ps.Add(a0, False)
        Loop
      Else
        ' Any other shape, such as a 3x3 table, is rejected, and the message reports the bounds.
        errorMessage = "The points argument array(" & points.ArrayRowBound.ToString & "x" & points.ArrayColumnBound.ToString & ") is expected to be either an array of points or pairs of numbers."
        Return False
      End If

      ' Obtain result:
      pclosest = Vector2d.Closest(p, ps.ToArray)

      ' The result is a single row, with the x coordinate in (0,0) and the y coordinate in (0,1),
      ' both in pUnits.
      result = New GeneralValue(0, 1) {{New GeneralValue, New GeneralValue}}
      GeneralValue.SetNumberAndUnits(result(0, 0), pclosest(0), pUnits)
      GeneralValue.SetNumberAndUnits(result(0, 1), pclosest(1), pUnits)
      returnValue.Array = result
      Return True
    End Function

    ''' <summary>
    ''' Tests whether point lies inside the polygon traced by fencePoints and returns a Boolean.
    ''' Fence points may be nested point arrays or a two-row or two-column table of numbers.
    ''' </summary>
    Public Shared Function Contains(ByVal fencePoints As GeneralValue, _
                                    ByVal point As GeneralValue, _
                                    ByRef returnValue As GeneralValue, _
                                    ByRef errorMessage As String) As Boolean

      Dim p As Vector2d = Nothing ' The point.
      Dim ps As List(Of Vector2d) ' The fence points.
      Dim pUnits As Units = Nothing  ' The units of the first coordinate, as a Units object.
      Dim sUnits As Units = Nothing  ' The units of the second coordinate, as a Units object.

      ' The two coordinates keep separate units (pUnits and sUnits). Each fence coordinate is
      ' converted to the units of its own axis.
      If Not GeneralValue.ConvertToVector2d(point, p, pUnits, sUnits, errorMessage) Then Return False
      If fencePoints.ValueType <> ValueTypeEnum.Array Then errorMessage = "Requires the second argument to be an array of 2d points." : Return False

      ' Convert the fence points to give, in 2d, to contains method:
      ps = New List(Of Vector2d)(New Vector2d() {})
      Dim f0 As Vector2d : f0 = Nothing
      ' The type of the first cell decides the layout. If it is an array, every element must be a
      ' nested point.
      If fencePoints(0, 0).ValueType = ValueTypeEnum.Array Then
        ' With nested points, a single column (column bound 0) is walked by row. Otherwise the
        ' single row is walked by column.
        Dim vertical As Boolean = fencePoints.ArrayColumnBound = 0
        Dim Length As Integer : If vertical Then Length = fencePoints.ArrayRowBound Else Length = fencePoints.ArrayColumnBound
        For index As Integer = 0 To Length
          Dim f0Gv As GeneralValue : If vertical Then f0Gv = fencePoints(index, 0) Else f0Gv = fencePoints(0, index)
          f0 = New Vector2d()
          If f0Gv.ValueType <> ValueTypeEnum.Array Then errorMessage = "The 'fencePoints' argument appears to be an array of points, but at least one of the elements is not an array; it's value type " + f0Gv.ValueType.ToString + "." : Return False
          Dim f0c0 As GeneralValue : f0c0 = f0Gv(0, 0)
          If f0c0.ValueType <> ValueTypeEnum.Number Then errorMessage = "Element (" + index.ToString + ") of the 'fencePoints' argument is not numeric." : Return False
          ' If the point has no units, the first fence coordinate with units sets them for the
          ' rest of the fence.
          If pUnits Is Nothing AndAlso f0c0.Units IsNot Nothing Then pUnits = f0c0.Units
          If Not Units.TryConvert(f0c0.Number, f0c0.Units, pUnits, f0(0)) Then errorMessage = "One of the fence points has incompatible units with those of the 'point' argument." : Return False
          ' Each nested point must be exactly 1x2 or 2x1. Its second coordinate is read from
          ' whichever cell holds it.
          If f0Gv.ArrayColumnBound = 1 AndAlso f0Gv.ArrayRowBound = 0 Then
            f0c0 = f0Gv(0, 1)
          ElseIf f0Gv.ArrayRowBound = 1 AndAlso f0Gv.ArrayColumnBound = 0 Then
            f0c0 = f0Gv(1, 0)
          Else
            errorMessage = "Element (" + index.ToString + ") of the 'fencePoints' argument is not two-dimensional."
            Return False
          End If
          If f0c0.ValueType <> ValueTypeEnum.Number Then errorMessage = "Element (" + index.ToString + ") of the 'fencePoints' is not numeric." : Return False
          If sUnits Is Nothing AndAlso f0c0.Units IsNot Nothing Then sUnits = f0c0.Units
          If Not Units.TryConvert(f0c0.Number, f0c0.Units, sUnits, f0(1)) Then errorMessage = "One of the fence points has incompatible units with those of the 'point' argument." : Return False
          ps.Add(f0, False)
        Next
      ElseIf fencePoints(0, 0).ValueType = ValueTypeEnum.Number Then
        ' In the numeric table, two columns mean one point per row. Otherwise points are read down
        ' two rows, column by column.
        Dim vertical As Boolean = fencePoints.ArrayColumnBound = 1
        Dim length As Integer : If vertical Then length = fencePoints.ArrayRowBound Else length = fencePoints.ArrayColumnBound
        For index As Integer = 0 To length
          Dim f0c0 As GeneralValue
          If vertical Then f0c0 = fencePoints(index, 0) Else f0c0 = fencePoints(0, index)
          f0 = New Vector2d()
          If f0c0.ValueType <> ValueTypeEnum.Number Then errorMessage = "Element (" + index.ToString + ") of the 'fencePoints' argument is not numeric." : Return False
          If pUnits Is Nothing AndAlso f0c0.Units IsNot Nothing Then pUnits = f0c0.Units
          If Not Units.TryConvert(f0c0.Number, f0c0.Units, pUnits, f0(0)) Then errorMessage = "One of the fence points has incompatible units with those of the 'point' argument." : Return False
          ' The second coordinate comes from column 1 or row 1, matching the orientation chosen
          ' above.
          If vertical Then f0c0 = fencePoints(index, 1) Else f0c0 = fencePoints(1, index)
          If f0c0.ValueType <> ValueTypeEnum.Number Then errorMessage = "Element (" + index.ToString + ") of the 'fencePoints' is not numeric." : Return False
          If sUnits Is Nothing AndAlso f0c0.Units IsNot Nothing Then sUnits = f0c0.Units
          If Not Units.TryConvert(f0c0.Number, f0c0.Units, sUnits, f0(1)) Then errorMessage = "One of the fence points has incompatible units with those of the 'point' argument." : Return False
          ps.Add(f0, False)
        Next
      Else
        ' For example, a first cell holding text is rejected here.
        errorMessage = "The 'fencePoints' argument is not an array of numbers nor nested points." : Return False
      End If

      ' The test runs in the shared units, with a tolerance of 0.000001 in those units.
      returnValue.Boolean = Vector2d.Contains(ps, p, True, 0.000001)
      Return True

    End Function

    ''' <summary>
    ''' Computes the cross product of two vectors of 2 or 3 components, given as rows or columns,
    ''' and returns a 3x1 column. GeneralValue.Operate does the arithmetic, so units carry through
    ''' the products and differences.
    ''' </summary>
    Public Shared Function Cross(ByVal a As GeneralValue, ByVal b As GeneralValue, _
                                 ByRef returnValue As GeneralValue, _
                                 ByRef errorMessage As String) As Boolean
      Dim ai, bi As GeneralValue()
      Dim ao As GeneralValue(,)
      Dim x, y, t As GeneralValue

      ' Parse arguments:
      If a.ValueType <> ValueTypeEnum.Array Then errorMessage = "Requires two vector arguments." : Return False
      If b.ValueType <> ValueTypeEnum.Array Then errorMessage = "Requires two vector arguments." : Return False
      ' - First:
      Dim isRow As Boolean
      Dim length As Integer
      ' A value with both bounds above zero is a table, not a vector, and is refused.
      If a.ArrayColumnBound > 0 AndAlso a.ArrayRowBound > 0 Then errorMessage = "not valid for a matrix argument." : Return False
      If a.ArrayColumnBound > 0 Then length = a.ArrayColumnBound : isRow = False Else length = a.ArrayRowBound : isRow = True
      ' - Second:
      Dim bIsRow As Boolean
      Dim bLength As Integer
      If b.ArrayColumnBound > 0 AndAlso b.ArrayRowBound > 0 Then errorMessage = "not valid for a matrix argument." : Return False
      If b.ArrayColumnBound > 0 Then bLength = b.ArrayColumnBound : bIsRow = False Else bLength = b.ArrayRowBound : bIsRow = True
      ' The last index must be 1 or 2, meaning 2 or 3 components, and both vectors must agree. For
      ' example, a 3-component vector and a 2-component vector fail here.
      If length = 0 OrElse length > 2 OrElse length <> bLength Then errorMessage = "Requires two vector arguments of the same length." : Return False

      ' To arrays:
      ai = New GeneralValue(2) {}
      ' The copies always have three slots. For 2-component input, slot 2 stays Nothing and is
      ' never used.
      bi = New GeneralValue(2) {}
      ' When the column bound is zero, the vector is a column and is read as (index,0). Otherwise
      ' it is a row and is read as (0,index).
      For index As Integer = 0 To length
        If isRow Then
          ai(index) = a.ArrayItem(index, 0)
        Else
          ai(index) = a.ArrayItem(0, index)
        End If
        If bIsRow Then
          bi(index) = b.ArrayItem(index, 0)
        Else
          bi(index) = b.ArrayItem(0, index)
        End If
      Next

      ' Perform operation:
      ao = New GeneralValue(2, 0) {}
      ' For 2d input, the x and y components are zero values from GetNew(0), and only the z
      ' component below is computed.
      If length = 1 Then
        ao(0, 0) = GeneralValue.GetNew(0)
        ao(1, 0) = GeneralValue.GetNew(0)
      Else
        ' The x component is a1*b2 - a2*b1. Each Operate call checks units and can fail with its
        ' own message.
        x = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(1), OperatorTypeEnum.Times, bi(2), x, errorMessage) Then Return False
        y = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(2), OperatorTypeEnum.Times, bi(1), y, errorMessage) Then Return False
        t = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(x, OperatorTypeEnum.Minus, y, t, errorMessage) Then Return False
        ao(0, 0) = t
        ' The y component is a2*b0 - a0*b2. The x and y temporaries are reused, so the subtraction
        ' order is reversed here.
        x = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(0), OperatorTypeEnum.Times, bi(2), x, errorMessage) Then Return False
        y = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(2), OperatorTypeEnum.Times, bi(0), y, errorMessage) Then Return False
        t = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(y, OperatorTypeEnum.Minus, x, t, errorMessage) Then Return False
        ao(1, 0) = t
      End If
      ' The z component is a0*b1 - a1*b0. For example, (1,0,0)x(0,1,0) gives 1*1 - 0*0 = 1, for a
      ' result of (0,0,1).
      x = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(0), OperatorTypeEnum.Times, bi(1), x, errorMessage) Then Return False
      y = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(ai(1), OperatorTypeEnum.Times, bi(0), y, errorMessage) Then Return False
      t = GeneralValue.GetNew(0) : If Not GeneralValue.Operate(x, OperatorTypeEnum.Minus, y, t, errorMessage) Then Return False
      ao(2, 0) = t

      ' Set result:
      returnValue.Array = ao

      Return True
    End Function

    ''' <summary>
    ''' Returns the text "OK (r)" when |r| &lt;= 1 and "NG (r)" otherwise. Here r is n itself, or n
    ''' divided by limit when a limit is given.
    ''' </summary>
    Public Shared Function DCR(ByVal n As GeneralValue, _
                               ByVal limit As GeneralValue, _
                               ByRef returnValue As GeneralValue, _
                               ByRef errorMessage As String) As Boolean
      Dim result As Double
      Dim limitConverted As Double

      If n.ValueType <> ValueTypeEnum.Number Then errorMessage = "number must be numeric." : Return False
      ' Without a limit, n is treated as a ratio already, so it must have no units.
      If limit Is Nothing Then
        If n.Units IsNot Nothing Then errorMessage = "number must be unitless." : Return False
        If Math.Abs(n.Number) <= 1 Then
          returnValue.Text = "OK (" + Math1.Format(n.Number) + ")"
        Else
          returnValue.Text = "NG (" + Math1.Format(n.Number) + ")"
        End If
      Else
        If limit.ValueType <> ValueTypeEnum.Number Then errorMessage = "limit must be numeric." : Return False
        ' The limit is converted into the units of n, so a ratio like 8 kN over 10000 N compares
        ' as 8/10 = 0.8.
        If Not Units.TryConvert(limit.Number, limit.Units, n.Units, limitConverted) Then _
          errorMessage = "number and limit must have compatible units." : Return False
        ' A zero limit is rejected before the division, so an infinite or NaN ratio is never
        ' formatted.
        If limitConverted = 0 Then errorMessage = "limit is zero." : Return False
        result = n.Number / limitConverted
        ' Negative ratios are judged by size. For example, -12/10 = -1.2 gives "NG" followed by
        ' the formatted ratio.
        If Math.Abs(result) <= 1 Then
          returnValue.Text = "OK (" + Math1.Format(result) + ")"
        Else
          returnValue.Text = "NG (" + Math1.Format(result) + ")"
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Returns the determinant of a square matrix that has no units, as a plain number.
    ''' </summary>
    Public Shared Function Determinant(ByVal a As GeneralValue, _
                                       ByRef returnValue As GeneralValue, _
                                       ByRef errorMessage As String) As Boolean
      ' The bounds are compared before conversion. For example, 3x3 (bounds 2,2) passes and 2x3 is
      ' rejected.
      If a.ArrayColumnBound <> a.ArrayRowBound Then errorMessage = "Requires a square matrix." : Return False

      Dim m As Matrix = Nothing   ' The 2d matrix.
      Dim munits As Units = Nothing   ' The units of the matrix, as a Units object.

      Dim result As Double
      If Not GeneralValue.ConvertToMatrix(a, m, munits, errorMessage) Then Return False
      ' A matrix that carries units is refused, so the result never needs combined units.
      If munits IsNot Nothing Then errorMessage = "not defined for a matrix with units." : Return False

      ' Any failure inside Matrix.Determinant is reported through errorMessage instead of
      ' propagating.
      Try
        result = Matrix.Determinant(m)
      Catch ex As Exception
        errorMessage = ex.Message
        Return False
      End Try

      ' The result is set with no units, which is consistent with the unitless input required
      ' above.
      GeneralValue.SetNumberAndUnits(returnValue, result, Nothing)

      Return True
    End Function

  End Class

End Class
End Namespace
