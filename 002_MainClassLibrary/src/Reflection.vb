' Reads and writes object properties named by text paths through reflection, and converts values
' to and from text for line-based files. A path such as A.Items(2).Name is split on dots outside
' quotes by SplitPropName. GetPropertyInfo then resolves each segment in turn, and the indexer
' helpers turn a parenthesised suffix into an index array; GetPropertyValue and the
' SetPropertyValue overloads are built on that walk. On output, GetFormattedValue wraps strings in
' StringQualifier markers and swaps line feeds and the delimiter for tokens, and ReplaceQualifiers
' reverses this on input. Fields are matched to property names only by position, so writer and
' reader must use the same property order and delimiter.
Imports System.Reflection
Imports System.Text.RegularExpressions
Public Class Reflection
  ''' <summary>
  ''' Used by GetMethod's fallback scan, so only public static methods, including inherited static
  ''' ones, are considered there unless the caller passes other flags.
  ''' </summary>
  Public Const defaultBindingFlags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy Or BindingFlags.InvokeMethod
  ''' <summary>
  ''' Stands in for the field delimiter inside a qualified string, so splitting a line on the
  ''' delimiter cannot cut such a value apart.
  ''' </summary>
  Public Const DelimiterQualifier As String = "vbDl"
  ''' <summary>
  ''' Stands in for a line feed, so that a multi-line string still occupies a single line of the
  ''' file.
  ''' </summary>
  Public Const LineFeedQualifier As String = "vbLf"
  ''' <summary>
  ''' Written at both ends of a qualified string; readers test for it at the start of a field to
  ''' decide whether to undo the token replacements.
  ''' </summary>
  Public Const StringQualifier As String = "vbStr"
  Public Shared Function GetAssemblyName() As String
    ' Gives the name of the process's entry assembly rather than of the assembly holding this
    ' class.
    Return [Assembly].GetEntryAssembly().GetName().Name
  End Function

  ''' <summary>
  ''' retInfo comes back Nothing when the path does not resolve, and the writers below rely on that
  ''' to tell a missing property from a property whose value is Nothing.
  ''' </summary>
  Public Shared Function GetFormattedValue(ByVal [object] As Object,
                                           ByVal propertyName As String,
                                           ByVal format As String,
                                           ByVal showUnits As Boolean,
                                           Optional ByRef retInfo As PropertyInfo = Nothing,
                                           Optional ByVal isFileIO As Boolean = False,
                                           Optional ByVal dLim As Char = "|"c) As String
    ' An unresolved path yields Nothing here, which the overload below formats as the text
    ' "Nothing".
    Dim val As Object = GetPropertyValue([object], propertyName, retInfo)
    Return GetFormattedValue(val, format, showUnits, retInfo, isFileIO, dLim)
  End Function

  ''' <summary>
  ''' Picks a formatting rule from the value's runtime type. Strings, VectorBase subclasses and
  ''' Color are tested first, and everything else is routed by its TypeCode.
  ''' </summary>
  Public Shared Function GetFormattedValue(ByVal value As Object,
                                           ByVal format As String,
                                           ByVal showUnits As Boolean,
                                           ByVal propertyInfo As PropertyInfo,
                                           ByVal isFileIO As Boolean,
                                           ByVal dLim As Char) As String
    ' The literal "Nothing" is also recognised on input: SetPropertyValue stores Nothing when it
    ' receives this text and no earlier type case applies.
    If value Is Nothing Then Return "Nothing"
    Dim boundUnits As Units = Nothing
    ' When showUnits is False, boundUnits stays Nothing, so every units branch below falls back to
    ' plain ToString.
    If showUnits Then boundUnits = Units.GetUnitsFromAttribute(propertyInfo)

    Dim this_type As Type = value.GetType()
    ' This is an exact type test. A qualified string is produced only for file output, because
    ' only the reader side undoes the tokens.
    If this_type Is GetType(String) Then
      If isFileIO Then
        ' Example with dLim "|": the value a|b becomes vbStravbDlbvbStr.
        Return GetQualifiedString(CStr(value), CStr(dLim))
      Else
        Return CStr(value)
      End If
    ElseIf this_type.IsSubclassOf(GetType(VectorBase)) Then
      Dim v As VectorBase = DirectCast(value, VectorBase)
      If showUnits AndAlso boundUnits IsNot Nothing Then
        ' The same bound units are passed for both unit arguments of Units.GetFormattedString.
        Return Units.GetFormattedString(v, boundUnits, boundUnits, format)
      Else
        Return v.ToString(format)
      End If
    ElseIf this_type Is GetType(Drawing.Color) Then
      Dim c As Drawing.Color = CType(value, Drawing.Color)
      ' Color ignores the format argument.
      Return c.ToString()
    Else
      ' Enums report the TypeCode of their underlying integer type, and types without IConvertible
      ' report TypeCode.Object. Both reach Case Else, where ToString gives the enum member name or
      ' the object's own text.
      Select Case Convert.GetTypeCode(value)
        Case TypeCode.Boolean
          ' Booleans ignore format and always give True or False.
          Dim b As Boolean = CBool(value)
          Return b.ToString()
        Case TypeCode.DateTime
          Dim d As DateTime = CDate(value)
          Return d.ToString(format)
        Case TypeCode.Decimal
          Dim n As Decimal = CDec(value)
          Return n.ToString(format)
        Case TypeCode.Double
          Dim d As Double = CDbl(value)
          ' The format "auto" is a sentinel: it is replaced by the format string that
          ' Math1.NumberFormat returns for this value.
          If format = "auto" Then format = Math1.NumberFormat(d)
          If showUnits AndAlso boundUnits IsNot Nothing Then
            Return Units.GetFormattedString(d, boundUnits, boundUnits, format)
          Else
            Return d.ToString(format)
          End If
        Case TypeCode.Single
          Dim s As Single = CSng(value)
          ' The value is widened to Double only to choose the format; without units it is still
          ' printed as a Single.
          If format = "auto" Then format = Math1.NumberFormat(CDbl(s))
          If showUnits AndAlso boundUnits IsNot Nothing Then
            Return Units.GetFormattedString(CDbl(s), boundUnits, boundUnits, format)
          Else
            Return s.ToString(format)
          End If
        ' Integer values are printed without the format string when no units apply.
        Case Else  'these are for integer types
          If showUnits AndAlso boundUnits IsNot Nothing Then
            Return Units.GetFormattedString(value, boundUnits, boundUnits, format)
          Else
            Return value.ToString()
          End If
      End Select
    End If
  End Function

  ''' <summary>
  ''' Looks first for an exact public overload matching argTypes. Failing that, it scans methods
  ''' under methodBindingFlags. A candidate matches when its parameter types are identical to
  ''' argTypes, or when it ends in a ParamArray of a primitive element type, its fixed parameters
  ''' match exactly and every remaining argument type equals that element type. Example: F(s As
  ''' String, ParamArray x() As Double) with argTypes {String, Double, Double} matches through the
  ''' ParamArray branch.
  ''' </summary>
  Public Shared Function GetMethod(ByVal methodProvider As Type,
                                   ByVal methodName As String,
                                   ByVal argTypes() As Type,
                                   Optional ByVal methodBindingFlags As BindingFlags = defaultBindingFlags) As MethodInfo
    ' Get the method information.
    Dim methodInfo As MethodInfo = methodProvider.GetMethod(methodName, argTypes)
    If methodInfo IsNot Nothing Then Return methodInfo
    ' The ParamArray branch requires nParms < nArgs, so it matches only when at least two trailing
    ' arguments go into the array.
    Dim nArgs As Integer = argTypes.Length

    ' We didn't find a match using the argument types.  Search a little further.
    Dim matched As Boolean
    Dim minfos() As MethodInfo = methodProvider.GetMethods(methodBindingFlags)
    For Each minfo In minfos
      If minfo.Name = methodName Then
        ' The method name matches.  Check the parameter types.
        Dim parms() As ParameterInfo = minfo.GetParameters
        Dim nParms As Integer = parms.Length
        If nParms = nArgs Then
          ' The number of arguments matches.
          matched = True
          Dim j As Integer = 0
          For Each pi In parms
            ' Types are compared by identity, so no widening or inheritance is allowed: an Integer
            ' argument does not match a Double parameter.
            If pi.ParameterType IsNot argTypes(j) Then
              matched = False
              Exit For
            End If
            j += 1
          Next
          If matched Then Return minfo
        ElseIf nParms > 0 AndAlso nParms < nArgs Then
          Dim j As Integer
          Dim pi As ParameterInfo = parms(nParms - 1)
          Dim t As Type = pi.ParameterType.GetElementType
          ' AndAlso keeps t.IsPrimitive from being evaluated when the last parameter is not an
          ' array and t is Nothing.
          If pi.ParameterType.IsArray AndAlso
             pi.IsDefined(GetType(ParamArrayAttribute), False) AndAlso
             t.IsPrimitive Then
            ' We have a params array
            matched = True
            j = 0
            ' When this loop runs to completion, j is left at nParms - 1, the first argument index
            ' that belongs to the ParamArray; the While loop below continues from there.
            For j = 0 To nParms - 2
              If parms(j).ParameterType IsNot argTypes(j) Then
                matched = False
                Exit For
              End If
            Next
            If matched Then
              pi = parms(nParms - 1)
              t = pi.ParameterType.GetElementType
              While j < nArgs
                If t IsNot argTypes(j) Then
                  matched = False
                  Exit While
                End If
                j += 1
              End While
            End If
          Else
            matched = False
          End If
          If matched Then
            ' The last arguemnts (if any) match the element type of the array.
            Return minfo
          End If
        End If
      End If
    Next
    ' Returns Nothing when no method passes either test.
    Return Nothing
  End Function

  ''' <summary>
  ''' Splits a segment such as Items(2) or Items(key)rest into a property name, an index text and a
  ''' remainder, and writes the remainder back to propertyName. On success, [object] is the object
  ''' to pass to GetValue together with retIndices. On failure, retPropertyInfo is Nothing.
  ''' </summary>
  Private Shared Sub GetPropertyIndices(ByRef [object] As Object,
                                        ByRef propertyName As String,
                                        ByRef retIndices() As Object,
                                        ByRef retPropertyInfo As PropertyInfo)
    'if property name contains an array or collection indexer like (2) or (i) or (Element)
    'the retIndices returns with the index object
    Dim indexPattern As String = "(?<e>.*)\((?<i>.*)\)(?<pn>.*)"
    Dim match As Match = Regex.Match(propertyName, indexPattern)
    ' The e group is greedy, so the last opening parenthesis in the segment separates the name
    ' from the index.
    retPropertyInfo = [object].GetType.GetProperty(match.Result("${e}"))
    If retPropertyInfo Is Nothing Then Exit Sub
    Dim indexString As String = match.Result("${i}")
    Dim param() As ParameterInfo = retPropertyInfo.GetIndexParameters
    propertyName = match.Result("${pn}")
    ' The named property is not itself indexed, so its value is fetched and an Item indexer is
    ' looked up on the runtime type of that value. Example: Layers(3) sets [object] to the Layers
    ' value, retPropertyInfo to its Item(Integer) and retIndices to {3}.
    If param.Length = 0 Then
      [object] = retPropertyInfo.GetValue([object], Nothing)
      ' A Nothing collection makes the lookup fail instead of throwing.
      If [object] Is Nothing Then
        retPropertyInfo = Nothing
        Exit Sub
      End If
      Dim enumObj As Integer
      If Integer.TryParse(indexString, enumObj) Then
        retPropertyInfo = [object].GetType.GetProperty("Item", New Type() {GetType(Integer)})
        If retPropertyInfo Is Nothing Then Exit Sub
        retIndices = New Object() {enumObj}
      Else
        ' Text that does not parse as an Integer is treated as a string key, with surrounding
        ' quotes removed.
        indexString = indexString.Trim(New Char() {""""c})
        retPropertyInfo = [object].GetType.GetProperty("Item", New Type() {GetType(String)})
        If retPropertyInfo Is Nothing Then Exit Sub
        retIndices = New Object() {indexString}
      End If
    Else
      ' The named property takes index parameters itself, so the index text is converted to the
      ' type of the first parameter only. An enum index is parsed by name; other types go through
      ' Convert.ChangeType. A conversion failure throws to the caller.
      Dim indexType As Type = param(0).ParameterType
      If indexType.IsEnum Then
        retIndices = New Object() {[Enum].Parse(indexType, indexString)}
      Else
        retIndices = New Object() {Convert.ChangeType(indexString, indexType)}
      End If
    End If
  End Sub

  ''' <summary>
  ''' Type-only version of the parsing above: with no instance available, the Item indexer is looked
  ''' up on the property's declared type rather than on a runtime value.
  ''' </summary>
  Private Shared Sub GetPropertyIndices(ByRef objectType As Type,
                                        ByRef propertyName As String,
                                        ByRef retIndices() As Object,
                                        ByRef retPropertyInfo As PropertyInfo)
    'if property name contains an array or collection indexer like (2) or (i) or (Element)
    'the retIndices returns with the index object
    Dim indexPattern As String = "(?<e>.*)\((?<i>.*)\)(?<pn>.*)"
    Dim match As Match = Regex.Match(propertyName, indexPattern)
    retPropertyInfo = objectType.GetProperty(match.Result("${e}"))
    If retPropertyInfo Is Nothing Then Exit Sub
    Dim indexString As String = match.Result("${i}")
    Dim param() As ParameterInfo = retPropertyInfo.GetIndexParameters
    propertyName = match.Result("${pn}")
    If param.Length = 0 Then
      Dim enumObj As Integer
      If Integer.TryParse(indexString, enumObj) Then
        retPropertyInfo = retPropertyInfo.PropertyType.GetProperty("Item", New Type() {GetType(Integer)})
        If retPropertyInfo Is Nothing Then Exit Sub
        retIndices = New Object() {enumObj}
      Else
        indexString = indexString.Trim(New Char() {""""c})
        retPropertyInfo = retPropertyInfo.PropertyType.GetProperty("Item", New Type() {GetType(String)})
        If retPropertyInfo Is Nothing Then Exit Sub
        retIndices = New Object() {indexString}
      End If
    Else
      Dim indexType As Type = param(0).ParameterType
      If indexType.IsEnum Then
        retIndices = New Object() {[Enum].Parse(indexType, indexString)}
      Else
        retIndices = New Object() {Convert.ChangeType(indexString, indexType)}
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handles a segment ending in a quoted key, such as Values("m11"), where the regex takes name
  ''' Values and key m11 and has no remainder group. Unlike GetPropertyIndices, this version throws
  ''' when the named property is missing.
  ''' </summary>
  Private Shared Sub GetPropertyIndicesDictionary(ByRef [object] As Object,
                                                  ByRef propertyName As String,
                                                  ByRef retIndices() As Object,
                                                  ByRef retPropertyInfo As PropertyInfo)
    'if propertyname contains a dictionary or collection by string indexer like ("m11") (oname)
    'the retIndices returns with the index object
    Dim indexPattern As String = "(?<e>.*)\(""(?<i>.*)""\)"
    Dim match As Match = Regex.Match(propertyName, indexPattern)
    retPropertyInfo = [object].GetType.GetProperty(match.Result("${e}"))
    If retPropertyInfo Is Nothing Then Throw New NullReferenceException("Property '" & propertyName & "' not found for object of type '" & [object].GetType.ToString() & "'.")
    Dim indexString As String = match.Result("${i}")
    Dim param() As ParameterInfo = retPropertyInfo.GetIndexParameters
    If param.Length = 0 Then
      ' As in GetPropertyIndices, [object] is replaced by the collection, and the key is applied
      ' to that collection's Item(String) indexer.
      [object] = retPropertyInfo.GetValue([object], Nothing)
      indexString = indexString.Trim(New Char() {""""c})
      retPropertyInfo = [object].GetType.GetProperty("Item", New Type() {GetType(String)})
      retIndices = New Object() {indexString}
    Else
      ' For an indexed property, the quoted text is converted to the first index parameter's type.
      Dim indexType As Type = param(0).ParameterType
      If indexType.IsEnum Then
        retIndices = New Object() {[Enum].Parse(indexType, indexString)}
      Else
        retIndices = New Object() {Convert.ChangeType(indexString, indexType)}
      End If
    End If
  End Sub

  ''' <summary>
  ''' Type-only counterpart: the Item(String) indexer is looked up on the declared property type.
  ''' </summary>
  Private Shared Sub GetPropertyIndicesDictionary(ByRef objectType As Type,
                                                  ByRef propertyName As String,
                                                  ByRef retIndices() As Object,
                                                  ByRef retPropertyInfo As PropertyInfo)
    'if propertyname contains a dictionary or collection by string indexer like ("m11") (oname)
    'the retIndices returns with the index object
    Dim indexPattern As String = "(?<e>.*)\(""(?<i>.*)""\)"
    Dim match As Match = Regex.Match(propertyName, indexPattern)
    retPropertyInfo = objectType.GetProperty(match.Result("${e}"))
    Dim indexString As String = match.Result("${i}")
    Dim param() As ParameterInfo = retPropertyInfo.GetIndexParameters
    If param.Length = 0 Then
      indexString = indexString.Trim(New Char() {""""c})
      retPropertyInfo = retPropertyInfo.PropertyType.GetProperty("Item", New Type() {GetType(String)})
      retIndices = New Object() {indexString}
    Else
      Dim indexType As Type = param(0).ParameterType
      If indexType.IsEnum Then
        retIndices = New Object() {[Enum].Parse(indexType, indexString)}
      Else
        retIndices = New Object() {Convert.ChangeType(indexString, indexType)}
      End If
    End If
  End Sub

  ''' <summary>
  ''' Walks a dotted path one segment at a time. Before each segment after the first, retObject is
  ''' replaced by the previous property's value, read with that segment's indices. On return,
  ''' retObject owns the final property and indices hold its index values, ready for GetValue or
  ''' SetValue. Example: Axis.Items(2).Name ends with retObject set to the third item and the
  ''' PropertyInfo for Name.
  ''' </summary>
  Public Shared Function GetPropertyInfo(ByVal [object] As Object,
                                         ByVal propertyName As String,
                                         Optional ByRef retObject As Object = Nothing,
                                         Optional ByRef indices() As Object = Nothing,
                                         Optional ByVal retType As Type = Nothing,
                                         Optional ByVal parameterTypes() As Type = Nothing) As PropertyInfo
    Dim localPropertyNames() As String = SplitPropName(propertyName)
    Dim retPropertyInfo As PropertyInfo = Nothing
    retObject = [object]
    ' retType and parameterTypes only narrow plain segments; indexed segments ignore them.
    For j As Int32 = 0 To localPropertyNames.Length - 1
      If j > 0 Then
        If retPropertyInfo Is Nothing Then Return Nothing
        retObject = retPropertyInfo.GetValue(retObject, indices)
      End If
      ' A Nothing value anywhere along the path returns Nothing instead of throwing.
      If retObject Is Nothing Then Return Nothing
      ' Indices are cleared for every segment, so only those of the last segment reach the caller.
      indices = Nothing
      Dim localPropertyName As String = localPropertyNames(j)
      ' The quoted-key pattern must be tested first, because "*(*)" would also match it.
      If localPropertyName Like "*(""*"")" Then
        'special case: propertyname contains a dictionary or collection by string indexer like ("m11") (oname)
        'the indices returns with the index object
        GetPropertyIndicesDictionary(retObject, localPropertyName, indices, retPropertyInfo)
      ElseIf localPropertyName Like "*(*)" Then
        'if property name contains an array or collection indexer like (2) or (i) or (Element)
        'the indices returns with the index object
        GetPropertyIndices(retObject, localPropertyName, indices, retPropertyInfo)
      Else
        ' Type.GetProperty with a name alone throws AmbiguousMatchException when the name is
        ' overloaded; retType and parameterTypes exist to narrow that choice.
        If retType Is Nothing Then
          If parameterTypes Is Nothing Then
            retPropertyInfo = retObject.GetType.GetProperty(localPropertyName)
          Else
            retPropertyInfo = retObject.GetType.GetProperty(localPropertyName, parameterTypes)
          End If
        Else
          If parameterTypes Is Nothing Then
            retPropertyInfo = retObject.GetType.GetProperty(localPropertyName, retType)
          Else
            retPropertyInfo = retObject.GetType.GetProperty(localPropertyName, retType, parameterTypes)
          End If
        End If
      End If
    Next
    Return retPropertyInfo
  End Function

  ''' <summary>
  ''' Same walk as above, but through declared property types with no instance. Members that exist
  ''' only on a runtime subclass are therefore not found. retType is reused as the current type at
  ''' each step; disambiguatingType takes the role of the return type in GetProperty.
  ''' </summary>
  Public Shared Function GetPropertyInfo(ByVal objectType As Type,
                                         ByVal propertyName As String,
                                         Optional ByVal retType As Type = Nothing,
                                         Optional ByRef indices() As Object = Nothing,
                                         Optional ByVal disambiguatingType As Type = Nothing,
                                         Optional ByVal parameterTypes() As Type = Nothing) As PropertyInfo
    Dim localPropertyNames() As String = SplitPropName(propertyName)
    Dim retPropertyInfo As PropertyInfo = Nothing
    For j As Int32 = 0 To localPropertyNames.Length - 1
      If j > 0 Then
        If retPropertyInfo Is Nothing Then Return Nothing
        retType = retPropertyInfo.PropertyType
      Else
        retType = objectType
      End If
      If retType Is Nothing Then Return Nothing
      indices = Nothing
      Dim localPropertyName As String = localPropertyNames(j)
      If localPropertyName Like "*(""*"")" Then
        'special case: propertyname contains a dictionary or collection by string indexer like ("m11") (oname)
        'the indices returns with the index object
        GetPropertyIndicesDictionary(retType, localPropertyName, indices, retPropertyInfo)
      ElseIf localPropertyName Like "*(*)" Then
        'if property name contains an array or collection indexer like (2) or (i) or (Element)
        'the indices returns with the index object
        GetPropertyIndices(retType, localPropertyName, indices, retPropertyInfo)
      Else
        If disambiguatingType Is Nothing Then
          If parameterTypes Is Nothing Then
            retPropertyInfo = retType.GetProperty(localPropertyName)
          Else
            retPropertyInfo = retType.GetProperty(localPropertyName, parameterTypes)
          End If
        Else
          If parameterTypes Is Nothing Then
            retPropertyInfo = retType.GetProperty(localPropertyName, disambiguatingType)
          Else
            retPropertyInfo = retType.GetProperty(localPropertyName, disambiguatingType, parameterTypes)
          End If
        End If
      End If
    Next
    Return retPropertyInfo
  End Function

  ''' <summary>
  ''' retIndices is ByVal, yet GetPropertyInfo fills it by reference and clears it for each segment.
  ''' Any index values passed in are therefore replaced by those of the last segment before GetValue
  ''' uses them.
  ''' </summary>
  Public Shared Function GetPropertyValue([object] As Object,
                                          propertyName As String,
                                          Optional ByRef returnInfo As PropertyInfo = Nothing,
                                          Optional ByVal retIndices() As Object = Nothing,
                                          Optional ByVal retType As Type = Nothing) As Object
    Dim retObject As Object = Nothing
    returnInfo = GetPropertyInfo([object], propertyName, retObject, retIndices, retType)
    If returnInfo IsNot Nothing Then
      ' GetValue is called on the owner of the last segment, not on the root object; an invalid
      ' index throws to the caller.
      Return returnInfo.GetValue(retObject, retIndices)
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Example: a line feed between a and b becomes vbStravbLfbvbStr.
  ''' </summary>
  Public Shared Function GetQualifiedString(ByVal s As String) As String
    Return StringQualifier & s.Replace(vbLf, LineFeedQualifier) & StringQualifier
  End Function

  Public Shared Function GetQualifiedString(ByVal s As String, ByVal dLim As String) As String
    ' The line feed is replaced before the delimiter, and ReplaceQualifiers(s, dLim) restores
    ' both.
    Return StringQualifier & s.Replace(vbLf, LineFeedQualifier).Replace(dLim, DelimiterQualifier) & StringQualifier
  End Function

  ''' <summary>
  ''' Lists the types that SetPropertyValue and TryConvert build from text. Decimal and DateTime are
  ''' not primitive types, so they return False here.
  ''' </summary>
  Public Shared Function IsAssignableFromString(ByVal tp As Type) As Boolean
    If tp.IsPrimitive Then Return True
    If tp Is GetType(String) Then Return True
    If tp.IsSubclassOf(GetType(VectorBase)) Then Return True
    If tp.IsSubclassOf(GetType(Box)) Then Return True
    If tp Is GetType(System.Drawing.Color) Then Return True
    If tp.IsEnum Then Return True
    If tp Is GetType(Alignment) Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Splits at the first "=", so the value may itself contain "=". The string must contain "=":
  ''' otherwise IndexOf gives -1 and Substring throws.
  ''' </summary>
  Public Shared Sub ParseAssignmentString(ByVal assignmentString As String,
                                          ByRef propertyName As String,
                                          ByRef propertyValue As String)
    Dim assignArray() As String = assignmentString.Split("=".ToCharArray)
    Dim assignPos As Int32 = assignmentString.IndexOf("=")
    propertyName = assignmentString.Substring(0, assignPos).Trim
    propertyValue = assignmentString.Substring(assignPos + 1).Trim
  End Sub

  Public Shared Function ParseAssignmentString(ByVal assignmentString As String) As String
    ' Without an "=", assignPos is -1 and the whole trimmed string is returned.
    Dim assignPos As Int32 = assignmentString.IndexOf("=")
    Dim value As String = assignmentString.Substring(assignPos + 1).Trim
    ' Delimiter tokens are left as they are, since no delimiter is known here.
    If value.StartsWith(StringQualifier) Then
      value = ReplaceQualifiers(value)
    End If
    Return value
  End Function

  ''' <summary>
  ''' Packs arguments for a method found through GetMethod's ParamArray branch. The fixed arguments
  ''' are copied across, and all arguments from the ParamArray position onward go into a new array
  ''' of the element type, which becomes the last value. Example: for (String, ParamArray Double()),
  ''' {"x", 1.0, 2.0} becomes {"x", {1.0, 2.0}}.
  ''' </summary>
  Public Shared Function ProcessParamArrayArgs(ByVal mi As MethodInfo, ByRef argVals() As Object) As Object()
    Dim parms() As ParameterInfo = mi.GetParameters()
    Dim maxIndex As Int32 = parms.Length - 1
    Dim newVals(maxIndex) As Object
    Array.Copy(argVals, newVals, maxIndex)

    ' Process the params array
    Dim tp As Type = parms(maxIndex).ParameterType.GetElementType()
    ' Storing a value into this typed array throws if the value is not of the element type.
    Dim varArgs As [Object] = Array.CreateInstance(tp, argVals.Length - maxIndex)
    newVals(maxIndex) = varArgs
    Dim i, j As Int32
    For j = maxIndex To argVals.Length - 1
      varArgs(i) = argVals(j)
      i += 1
    Next j
    Return newVals
  End Function

  ''' <summary>
  ''' Reads one record from rdr.ReadBlankLines and assigns the fields to propertyNames in order.
  ''' Fewer fields than names throws; extra fields are ignored. The Boolean results of
  ''' SetPropertyValue are discarded, so a failed assignment goes unreported.
  ''' </summary>
  Public Shared Sub ReadPropertyValues(ByVal rdr As IO1.Rdr,
                                       ByVal obj As Object,
                                       ByVal propertyNames() As String,
                                       ByVal dLim As Char)
    Dim s As String = rdr.ReadBlankLines
    Dim strs() As String = s.Split(dLim)
    For j As Int32 = 0 To propertyNames.Length - 1
      ' Fields that start with StringQualifier are unescaped, including delimiter tokens, before
      ' the path-based SetPropertyValue is called. That overload may still read a value containing
      ' "(" as a property path on obj.
      SetPropertyValue(obj, propertyNames(j), CObj(If(strs(j).StartsWith(StringQualifier), ReplaceQualifiers(strs(j), CStr(dLim)), strs(j))))
    Next j
  End Sub

  Public Shared Function ReplaceQualifiers(ByVal s As String) As String
    ' Every occurrence of the qualifier is removed, not only those at the ends, after the
    ' surrounding whitespace is trimmed.
    Return s.Trim().Replace(StringQualifier, "").Replace(LineFeedQualifier, vbLf)
  End Function

  Public Shared Function ReplaceQualifiers(ByVal s As String,
                                           ByVal dLim As String) As String
    Return s.Trim().Replace(StringQualifier, "").
        Replace(LineFeedQualifier, vbLf).
        Replace(DelimiterQualifier, dLim)
  End Function

  ''' <summary>
  ''' Splits on dots that lie outside double quotes, keeping the quotes. Example: A.Items("x.y").B
  ''' gives A, Items("x.y") and B. An empty name gives one empty segment.
  ''' </summary>
  Private Shared Function SplitPropName(ByRef propertyName As String) As String()
    Dim strs As New List(Of String)(New String() {})
    Dim str As String = ""
    Dim withinQuotes As Boolean, currChar As Char
    For Each currChar In propertyName
      If CStr(currChar) = """" Then
        withinQuotes = Not withinQuotes
        str &= CStr(currChar)
      ElseIf CStr(currChar) = "." Then
        If Not withinQuotes Then
          strs.Add(str)
          str = ""
        Else
          str &= CStr(currChar)
        End If
      Else
        str &= CStr(currChar)
      End If
    Next currChar
    strs.Add(str)
    Return strs.ToArray
  End Function

  ''' <summary>
  ''' Converts value to the property type by testing cases in a fixed order, so earlier cases win:
  ''' primitive, same value type, String, VectorBase, Box, Units, Font, Color, enum, Alignment,
  ''' assignable, the text "Nothing" and finally Convert.ChangeType. Any exception, including one
  ''' thrown by the setter, yields False.
  ''' </summary>
  Public Shared Function SetPropertyValue(ByVal [object] As Object,
                                          ByVal pi As PropertyInfo,
                                          value As Object,
                                          Optional ByVal indices() As Object = Nothing) As Boolean
    Try
      If value Is Nothing Then
        pi.SetValue([object], Nothing, indices)
        Return True
      End If
      Dim piType As Type = pi.PropertyType
      Dim valueType As Type = value.GetType
      ' Convert.ChangeType uses the current culture, so a text value such as 3.5 is parsed by
      ' local number rules.
      If piType.IsPrimitive Then
        pi.SetValue([object], Convert.ChangeType(value, piType), indices)
      ElseIf piType Is valueType AndAlso piType.IsValueType Then
        pi.SetValue([object], value, indices)
      ElseIf piType Is GetType(String) Then
        If valueType Is piType Then
          ' Only line-feed tokens are handled here; full unescaping is done by the callers.
          pi.SetValue([object], value.Replace(LineFeedQualifier, vbLf), indices)
        Else
          pi.SetValue([object], value.ToString(), indices)
        End If
      ElseIf piType.IsSubclassOf(GetType(VectorBase)) Then
        ' An existing vector is updated in place through Assign or TryParse instead of being
        ' replaced, and the result of that call is returned.
        Dim v As VectorBase = DirectCast(pi.GetValue([object], indices), VectorBase)
        If v Is Nothing Then
          If valueType Is GetType(String) Then
            If VectorBase.TryParse(CStr(value), v) Then
              pi.SetValue([object], v, indices)
              Return True
            End If
            Return False 'continuing not possible
          ElseIf valueType Is value.GetType() Then
            pi.SetValue([object], value, indices) 'works if same types
            Return True
          Else
            Return False
          End If
        Else 'vector already exists
          If valueType.IsSubclassOf(GetType(VectorBase)) Then
            Return VectorBase.Assign(value, v)
          ElseIf valueType Is GetType(String) Then
            Return VectorBase.TryParse(CStr(value), v)
          Else
            Return False
          End If
        End If
      ElseIf piType.IsSubclassOf(GetType(Box)) Then
        ' Box values follow the same rule: an existing box is filled by TryParseTo, otherwise a
        ' new one is parsed with piType and stored.
        Dim bx As Box = DirectCast(pi.GetValue([object], indices), Box)
        If bx Is Nothing Then
          If valueType Is GetType(String) Then
            If Box.TryParse(CStr(value), piType, bx, "") Then
              pi.SetValue([object], bx, indices)
              Return True
            End If
            Return False
          ElseIf valueType Is value.GetType() Then
            pi.SetValue([object], value, indices) 'works if same types
            Return True
          Else
            Return False
          End If
        Else
          If valueType Is GetType(String) Then
            Return Box.TryParseTo(CStr(value), bx, "")
          Else
            Return False
          End If
        End If
      ElseIf piType Is GetType(Units) Then
        If valueType Is piType Then
          pi.SetValue([object], value, indices)
        Else
          ' Any non-Units value is passed to Units.GetUnits.
          pi.SetValue([object], Units.GetUnits(value), indices)
        End If
      ElseIf piType Is GetType(Drawing.Font) Then
        pi.SetValue([object], TextStyle.GetFontFromString(CStr(value)), indices)
      ElseIf piType Is GetType(Drawing.Color) Then
        If valueType Is GetType(Drawing.Color) Then
          pi.SetValue([object], value, indices)
        Else
          pi.SetValue([object], Color1.Parse(CStr(value)), indices)
        End If
      ElseIf piType.IsEnum Then
        If valueType Is GetType(String) Then
          ' Enum text is parsed case-sensitively; numeric values are first converted to the enum's
          ' underlying type.
          pi.SetValue([object], [Enum].Parse(piType, CStr(value)), indices)
        Else
          pi.SetValue([object], Convert.ChangeType(value, [Enum].GetUnderlyingType(piType)), indices)
        End If
      ElseIf piType Is GetType(Alignment) AndAlso valueType Is GetType(String) Then
        pi.SetValue([object], Alignment.Parse(CStr(value)), indices)
      ElseIf piType.IsAssignableFrom(valueType) Then
        pi.SetValue([object], value, indices)
      ElseIf valueType Is GetType(String) AndAlso DirectCast(value, String) = "Nothing" Then
        pi.SetValue([object], Nothing, indices)
      Else
        pi.SetValue([object], Convert.ChangeType(value, piType), indices)
      End If
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Resolves the path, then prepares a string value. A qualified string is unescaped only when the
  ''' target is a String property. A string containing "(" is first tried as a property path on the
  ''' root object, and a non-Nothing result replaces the text, so a value such as Layers(0).Color
  ''' copies another property. Errors from that attempt are swallowed and the text is kept.
  ''' </summary>
  Public Shared Function SetPropertyValue(ByVal [object] As Object,
                                          ByVal propertyName As String,
                                          ByVal value As Object) As Boolean
    Dim retObject As Object = Nothing
    Dim indices() As Object = Nothing
    Dim pi As PropertyInfo = GetPropertyInfo([object], propertyName, retObject, indices)
    If pi Is Nothing Then Return False
    If value IsNot Nothing AndAlso value.GetType Is GetType(String) Then
      Dim s As String = CStr(value)
      If pi.PropertyType Is GetType(String) AndAlso s.StartsWith(StringQualifier) Then
        s = ReplaceQualifiers(s)
        value = s
      End If
      If s.Contains("(") Then
        Try
          Dim objNew As Object = GetPropertyValue([object], CStr(value))
          If objNew IsNot Nothing Then value = objNew
        Catch
        End Try
      End If
    End If
    Return SetPropertyValue(retObject, pi, value, indices)
  End Function

  Public Shared Function SetPropertyValue(ByVal [object] As Object,
                                          ByVal assignmentString As String) As Boolean
    Dim assignPos As Int32 = assignmentString.IndexOf("=")
    ' assignPos < 1 rejects both a missing "=" and an empty name before it.
    If assignPos < 1 Then Return False
    Dim propertyName As String = assignmentString.Substring(0, assignPos).Trim
    Dim retObject As Object = Nothing
    Dim indices() As Object = Nothing
    Dim pi As PropertyInfo = GetPropertyInfo([object], propertyName, retObject, indices)
    If pi Is Nothing Then Return False
    Dim s As String
    If pi.PropertyType Is GetType(String) Then
      ' For String targets, ReplaceQualifiers trims the text and undoes qualifiers and line-feed
      ' tokens; delimiter tokens are not restored.
      s = ReplaceQualifiers(assignmentString.Substring(assignPos + 1))
    Else
      s = assignmentString.Substring(assignPos + 1).Trim
    End If
    Dim value As Object = s
    ' As in the overload above, text containing "(" is tried as a property path on the root
    ' object.
    If s.Contains("(") Then
      Try
        Dim objNew As Object = GetPropertyValue([object], s)
        If objNew IsNot Nothing Then value = objNew
      Catch
      End Try
    End If
    Return SetPropertyValue(retObject, pi, value, indices)
  End Function

  ''' <summary>
  ''' Applies the same split and unescaping as ReadPropertyValues but returns the fields instead of
  ''' assigning them.
  ''' </summary>
  Public Shared Function SplitPropertyValues(ByVal rdr As IO1.Rdr,
                                             ByVal dlim As Char) As String()
    Dim s As String = rdr.ReadBlankLines
    Dim strs() As String = s.Split(dlim)
    For j As Int32 = 0 To strs.Length - 1
      If strs(j).StartsWith(StringQualifier) Then strs(j) = ReplaceQualifiers(strs(j), CStr(dlim))
    Next j
    Return strs
  End Function

  ''' <summary>
  ''' Builds a value of retType from text, using the same type cases as SetPropertyValue but without
  ''' an existing instance. It returns False on any exception or failed parse, and in those cases
  ''' retVal is not assigned.
  ''' </summary>
  Public Shared Function TryConvert(ByVal valStr As String, ByVal retType As Type, ByRef retVal As Object) As Boolean
    Try
      If valStr Is Nothing Then Return False
      If retType Is GetType(String) Then
        retVal = valStr
      ElseIf retType.IsSubclassOf(GetType(VectorBase)) Then
        Dim v As VectorBase = Nothing
        If VectorBase.TryParse(valStr, v) Then
          retVal = v
        Else
          Return False
        End If
      ElseIf retType.IsSubclassOf(GetType(Box)) Then
        Dim bx As Box = Nothing
        If Box.TryParse(valStr, retType, bx, "") Then
          retVal = bx
        Else
          Return False
        End If
      ElseIf retType Is GetType(Units) Then
        retVal = Units.GetUnits(valStr)
      ElseIf retType Is GetType(Drawing.Font) Then
        retVal = TextStyle.GetFontFromString(valStr)
      ElseIf retType Is GetType(Drawing.Color) Then
        Dim c As Drawing.Color
        If Color1.TryParse(valStr, c) Then
          retVal = c
        Else
          Return False
        End If
      ElseIf retType.IsEnum Then
        ' The incoming retVal is read as the ignore-case flag, with Nothing counting as False.
        retVal = [Enum].Parse(retType, valStr, CBool(retVal))
      ElseIf retType Is GetType(Alignment) Then
        retVal = Alignment.Parse(valStr)
      Else
        ' Primitives, Decimal and DateTime reach this branch and are converted with the current
        ' culture.
        retVal = Convert.ChangeType(valStr, retType)
      End If
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Shared Sub WritePropertyValue(ByVal sw As IO.TextWriter,
                                       ByVal obj As Object,
                                       ByVal propertyName As String)
    Dim retInfo As PropertyInfo = Nothing
    ' A null character is passed as the delimiter, so strings are still qualified for line feeds
    ' but no printable character is replaced by the delimiter token.
    Dim s As String = GetFormattedValue(obj, propertyName, "", False, retInfo, True, ControlChars.NullChar)
    ' retInfo is Nothing only when the path did not resolve; a property whose value is Nothing is
    ' written as the text Nothing instead.
    If retInfo Is Nothing Then Throw New Exception("Property '" & propertyName & "' not found for object of type '" & obj.GetType().Name & "'.")
    ' Produces Name = value, which SetPropertyValue(object, assignmentString) reads back.
    sw.WriteLine(propertyName & " = " & s)
  End Sub

  ''' <summary>
  ''' Writes all values on one line in the order of propertyNames, which ReadPropertyValues and
  ''' SplitPropertyValues rely on. A missing property throws before its field is written, which can
  ''' leave a partial line.
  ''' </summary>
  Public Shared Sub WritePropertyValues(ByVal sw As IO.TextWriter,
                                        ByVal obj As Object,
                                        ByVal propertyNames() As String,
                                        ByVal dLim As Char)
    Dim i_max As Int32 = propertyNames.Length
    Dim i As Int32
    Dim retInfo As PropertyInfo = Nothing
    For Each propertyName As String In propertyNames
      Dim s As String = GetFormattedValue(obj, propertyName, "", False, retInfo, True, dLim)
      If retInfo Is Nothing Then Throw New Exception("Property '" & propertyName & "' not found for object of type '" & obj.GetType().Name & "'.")
      sw.Write(s)
      i += 1
      ' The last field is followed by a line feed instead of the delimiter; with three names the
      ' output is a|b|c and a line feed.
      If i = i_max Then sw.Write(vbLf) Else sw.Write(dLim)
    Next propertyName
  End Sub
End Class
