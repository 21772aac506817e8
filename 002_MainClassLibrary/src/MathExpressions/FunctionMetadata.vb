' Describes the functions an expression may call and keeps them in a name-keyed registry of
' overload lists. FunctionMetadataCollection parses a tagged text stream into FunctionMetadata
' objects. The stream is either the embedded predefined list or a custom list passed to Read.
' Metadata sharing a name are grouped in a FunctionOverloadList, and each metadata gets one help
' topic. Each metadata points back to its overload list, which supplies its name, so it must be
' added to a list before its name or descriptions are asked for. FunctionOverloadList.Write emits
' lines in the same order Read consumes them, and lookups choose an overload by argument count.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Reflection

Namespace MathExpressions
Public Class FunctionMetadata
    Friend ApplicableContext As ApplicableContextEnum
    '    : A bit-mask specifying the cases in which the method is applicable.
    Private lArgCount As Integer
    '    : The number of arguments expected by the function.
    Friend ArgDescriptions() As String
    '    : Array of strings (0 to (lArgCount - 1)) containing descriptions of the function arguments.
    Friend ArgHasKeyWords() As Boolean
    '    : True or false depending on whether or not the argument has keywords (written as an array of strings, ArgKeyWords).
    Friend ArgKeyWords()() As String
    '    : Nothing if HasKeyWordArgs = False, or else individual items are Nothing if a given arg has no KeyWords.
    Friend lArgNames() As String
    '   : Array of strings (0 to (lArgCount - 1)) containing the names of the function's arguments.
    Friend ArgSpecialTypes() As FunctionArgSpecialTypeEnum
    '    : Array of FunctionArgSpecialTypeEnum (0 to (lArgCount - 1)) values for each of the function arguments.
    Friend Description As String
    '    : A description of the function for use in documentation.
    Friend DefiningExpression As MathExpression
    '    : An expression object that defines the function, if FunctionType = DefinedByExpression.
    Friend FunctionType As FunctionTypeEnum
    '    : Specifies whether the function is pre-defined with primative logic, or defined by an expression.
    Friend HasKeyWordArgs As Boolean
    '    : True/false value indicating if the function method metadata contains KeyWordArgs.
    Friend HasParamArray As Boolean
    '    : True or False value indicating whether or not the last argument to the function is variable in length (such as the avg(n1, n2, ...) function).
    Friend MethodInfo As MethodInfo
    '    : Type data for the method that implements the function, if FunctionType = Primative.
    Friend MethodName As String
    '    : The name of the method that implements the function, if FunctionType = Primative.
    Friend MethodProvider As Type
    '    : The type of the class that implements the function, if FunctionType = Primative.
    Friend MethodTypes() As Type
    '    : Array of .NET type information detailing the arguments for the function method (0 to (lArgCount - 1)).
    Friend OverloadList As FunctionOverloadList
    '    : The list in which the current function metadata is listed.
    Public ReadOnly Property ArgCount As Integer
        Get
            Return lArgCount
        End Get
    End Property

    Public ReadOnly Property ArgNames As String()
        '    : Array of strings (0 to (lArgCount - 1)) containing the names of the function's arguments.
        Get
            ' Returns a copy made with Clone, so changes to the returned array do not reach the
            ' stored names; Clone yields Object, which is converted to String() on return.
            Return lArgNames.Clone
        End Get
    End Property

    Public ReadOnly Property FunctionName As String
        '      : The name of the function as it appears in expressions, but in that case, followed by an argument list in brackets.
        Get
            ' The name comes from the owning overload list, so an alias registered later does not
            ' change it; the property dereferences OverloadList, so it fails for metadata not yet
            ' added to a list or already removed from one.
            Return OverloadList.Name
        End Get
    End Property

    Public Function GetDescription(ByVal argIndex As Integer) As String
        ' For a param-array function the last argument takes any extra arguments, so an index past
        ' the declared count is clamped to it; e.g. with 2 declared arguments, argIndex 4 becomes
        ' 1.
        If HasParamArray AndAlso (argIndex >= lArgCount) Then argIndex = lArgCount - 1
        ' Marker written on both sides of the highlighted argument name, both in the signature and
        ' in the heading of that argument's description below.
        Dim buh As String = "\{buh}"
        Dim returnString As String = OverloadList.Name & "("
        If lArgCount = 0 Then
            returnString = returnString & ")"
        Else
            ' Example: list name f, arguments x and y, argIndex 1 gives f(x, then y between
            ' markers, then the closing bracket; an index matching no argument, such as -1, leaves
            ' the signature unmarked.
            For k = 0 To lArgCount - 1
                If k = argIndex Then returnString = returnString & buh
                returnString = returnString & lArgNames(k)
                If k = argIndex Then returnString = returnString & buh
                If k = lArgCount - 1 Then
                    returnString = returnString & ")"
                Else
                    returnString = returnString & ", "
                End If
            Next k
        End If
        returnString = returnString & vbLf & vbLf & Description & vbLf & vbLf
        ' The per-argument section is added only for an in-range index, so a negative index yields
        ' just the signature and the function description.
        If (argIndex >= 0) AndAlso (argIndex < lArgCount) Then
            returnString = returnString & buh & lArgNames(argIndex) & buh & ":" & vbLf & ArgDescriptions(argIndex)
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' Builds the unmarked signature, strips special characters and pads it with dots to 100
    ''' characters, so descriptions of many functions line up in a column when listed one per line.
    ''' </summary>
    Public Function GetDescriptionPlainText() As String
        Dim returnString As String = OverloadList.Name & "("
        If lArgCount = 0 Then
            returnString = returnString & ")"
        Else
            For k = 0 To lArgCount - 1
                returnString = returnString & lArgNames(k)
                If k = lArgCount - 1 Then
                    returnString = returnString & ")"
                Else
                    returnString = returnString & ", "
                End If
            Next k
        End If
        ' Padding is applied to the stripped text, so markup does not count toward the 100; a
        ' signature already 100 characters or longer is neither padded nor cut.
        returnString = TextRenderer.StripSpecialChars(returnString).PadRight(100, "."c) &
            TextRenderer.StripSpecialChars(Description)
        Return returnString
    End Function

    ''' <summary>
    ''' Picks the drawing helper for a predefined function by name; functions defined by an
    ''' expression, and names not listed here, get Nothing.
    ''' </summary>
    Friend Shared Function GetDrawSpecialHandler(ByVal fm As FunctionMetadata) As SubexpressionFunction.DrawSpecialHandler
        If fm.FunctionType = FunctionTypeEnum.DefinedByExpression Then Return Nothing
        ' Matching uses the owning list's name, so an alias key does not change the choice. Some
        ' helpers are shared and configured through their constructor argument: choose and permute
        ' use Draw_choose_permute with False and True, and array, indexof, prod and summ share
        ' Draw_iteration with different IterationTypeEnum values.
        Select Case fm.FunctionName
            Case "abs" : Return New SubexpressionFunction.Draw_abs()
            Case "angle" : Return New SubexpressionFunction.Draw_angle()
            Case "array" : Return New SubexpressionFunction.Draw_iteration(IterationTypeEnum.Array)
            Case "cuberoot" : Return New SubexpressionFunction.Draw_cuberoot()
            Case "choose" : Return New SubexpressionFunction.Draw_choose_permute(False)
            Case "cross" : Return New SubexpressionFunction.Draw_cross_dot(False)
            Case "det", "magn" : Return New SubexpressionFunction.Draw_determinant_magnitude()
            Case "dot" : Return New SubexpressionFunction.Draw_cross_dot(True)
            Case "!" : Return New SubexpressionFunction.Draw_factorial()
            Case "if" : Return New SubexpressionFunction.Draw_if()
            Case "indexof" : Return New SubexpressionFunction.Draw_iteration(IterationTypeEnum.Index)
            Case "int" : Return New SubexpressionFunction.Draw_integral()
            Case "matrix" : Return New SubexpressionFunction.Draw_matrix()
            Case "permute" : Return New SubexpressionFunction.Draw_choose_permute(True)
            Case "prod" : Return New SubexpressionFunction.Draw_iteration(IterationTypeEnum.Product)
            Case "select" : Return New SubexpressionFunction.Draw_select()
            Case "sqrt" : Return New SubexpressionFunction.Draw_sqrt()
            Case "sub", "subarray", "subtable" : Return New SubexpressionFunction.Draw_subarray_subtable()
            Case "sum" : Return New SubexpressionFunction.Draw_sum()
            Case "summ" : Return New SubexpressionFunction.Draw_iteration(IterationTypeEnum.Sum)
            Case "trans" : Return New SubexpressionFunction.Draw_transpose()
            Case "unitvector" : Return New SubexpressionFunction.Draw_unitvector()
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Builds the same signature text as GetDescriptionPlainText; with stripRichTextFlags set, the
    ''' result is stripped and dot-padded to 100 characters, otherwise it is returned as built.
    ''' </summary>
    Public Function GetNameWithArgs(ByVal stripRichTextFlags As Boolean) As String
        Dim returnval As String = OverloadList.Name & "("
        For k = 0 To lArgCount - 1
            returnval = returnval & lArgNames(k)
            If k = lArgCount - 1 Then
                returnval = returnval & ")"
            Else
                returnval = returnval & ", "
            End If
        Next
        If stripRichTextFlags Then returnval = TextRenderer.StripSpecialChars(returnval).PadRight(100, "."c)
        Return returnval
    End Function

    ''' <summary>
    ''' Parameterless constructor used by Read, which then fills the fields from the metadata
    ''' stream.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Marks the metadata as defined by the given expression; the argument arrays and the overload
    ''' list are not set here.
    ''' </summary>
    Friend Sub New(ByVal defExpression As MathExpression)
        '   : Constructor.
        '
        DefiningExpression = defExpression
        FunctionType = FunctionTypeEnum.DefinedByExpression
    End Sub

    ''' <summary>
    ''' Lists each argument with its .NET parameter type, e.g. f(x as System.Double, n as
    ''' System.Int32); it indexes MethodTypes once per argument, so that array must have lArgCount
    ''' entries.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim returnval As String = OverloadList.Name & "("
        For k = 0 To lArgCount - 1
            returnval = returnval & lArgNames(k) & " as " & MethodTypes(k).ToString
            If k = lArgCount - 1 Then
                returnval = returnval & ")"
            Else
                returnval = returnval & ", "
            End If
        Next
        Return returnval
    End Function

    ' Embedded classes/enumerations:
    Friend Class FunctionMetadataCollection

        Implements IHelpProvider

        ' Constants:
        Private Const illegalFunctionNameChars As String = "+-*/^=?><,;:[]().'"

        ' Member variables:
        Private functions As Dictionary(Of String, FunctionMetadata.FunctionOverloadList)
        ''' <summary>
        ''' One help topic per metadata read successfully, in reading order; aliases add none.
        ''' </summary>
        Private lHelpTopics As List(Of HelpTopic)

        ' Constructor:
        Public Sub New()
            '
            functions = New Dictionary(Of String, FunctionMetadata.FunctionOverloadList)
            lHelpTopics = New List(Of HelpTopic)

            ' Read in the metadata:
            Dim resourceStream As Stream = Nothing
            ' Loads the predefined list shipped as an embedded resource; passing Nothing as the
            ' custom manager makes every list created from it predefined (IsCustom False).
            resourceStream = GetEmbeddedResource("FunctionMetadata.txt")
            Dim fmReader = New Rdr(resourceStream)
            Me.Read(fmReader, Nothing)
            fmReader.Close()

            ' Alias "avg" to "mean":
            Me.AddFunctionAlias("mean", "avg", "")
        End Sub

        ' Properties:
        Public ReadOnly Property Count As Integer
            Get
                ' Counts dictionary keys, so each alias counts separately even though it shares
                ' its target's overload list.
                Return functions.Count
            End Get
        End Property

        Public ReadOnly Property FunctionNames As IEnumerable(Of String)
            Get
                ' Live view of the dictionary keys, aliases included; it reflects later additions.
                Return functions.Keys
            End Get
        End Property

        Public ReadOnly Property FunctionOverloadLists As IEnumerable(Of FunctionOverloadList)
            Get
                Return functions.Values
            End Get
        End Property

        Public ReadOnly Property HelpTopics As ReadOnlyList(Of HelpTopic)
            Get
                Return lHelpTopics.ReadOnlyList
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal functionName As String) As FunctionOverloadList
            Get
                ' Plain dictionary lookup: an unknown name throws KeyNotFoundException instead of
                ' returning Nothing, so test with ContainsKey or use GetFunctionMetadata.
                Return functions.Item(functionName)
            End Get
        End Property

        ' Methods:
        Friend Function AddFunctionAlias(ByVal [alias] As String, ByVal functionName As String, ByRef errorMessage As String) As Boolean
            '   : Adds an "alias" name for a function with a non-illegal name.
            '
            For Each c As Char In [alias]
                ' Checks run in order: an illegal character is reported at its first occurrence
                ' before the target is looked up, and an existing alias key is checked last.
                If illegalFunctionNameChars.Contains(c) Then
                    errorMessage = "Function name cannot contain the '" & c & "' character."
                    Return False
                End If
            Next
            If Not functions.ContainsKey(functionName) Then
                errorMessage = "The function '" & functionName & "' is undefined."
                Return False
            End If
            If functions.ContainsKey([alias]) Then
                errorMessage = "A function with the name '" & [alias] & "' is already defined. It must be removed before adding an alias."
                Return False
            End If
            ' The alias key maps to the very same FunctionOverloadList object, so overloads added
            ' or removed later show under both names, and FunctionName on its metadata still
            ' returns the list's own name.
            functions.Add([alias], functions(functionName))
            Return True
        End Function

        Public Function ContainsKey(ByVal functionName As String) As Boolean
            Return functions.ContainsKey(functionName)
        End Function

        ''' <summary>
        ''' Returns the first overload, in the order added, whose count fits: exactly equal for a
        ''' fixed overload, or at least the declared count for a param-array one. With a fixed
        ''' 2-argument overload and a param-array overload declaring 1, a 3-argument call gets the
        ''' param-array one, a 0-argument call gets Nothing, and a 2-argument call gets whichever
        ''' was added first.
        ''' </summary>
        Public Function GetFunctionMetadata(ByVal functionName As String,
                                            ByVal argCount As Integer) As FunctionMetadata
            If functions.ContainsKey(functionName) Then
                Dim [overloads] = functions(functionName)
                For Each fm As FunctionMetadata In [overloads]
                    If fm.HasParamArray Then
                        If (argCount >= fm.lArgCount) Then Return fm
                    Else
                        If fm.lArgCount = argCount Then Return fm
                    End If
                Next
            End If
            Return Nothing
        End Function

        Public Function GetKeys() As String()
            Return functions.ToArrayKeys
        End Function

        Friend Sub GetOverloads(ByVal functionName As String, ByVal minArgCount As Integer, ByRef returnList As List(Of FunctionMetadata))
            '    : Fills returnList with those overloaded function metadata which contain >= minArgCount arguments.
            '
            returnList.Clear()
            ' Throws KeyNotFoundException for an unknown name, after returnList has already been
            ' cleared.
            Dim [overloads] = functions(functionName)
            For Each fm As FunctionMetadata In [overloads]
                ' Param-array overloads always qualify, whatever their declared count.
                If fm.HasParamArray OrElse (fm.lArgCount >= minArgCount) Then returnList.Add(fm)
            Next
            ' If nothing qualifies, the last overload alone is returned so the caller still gets
            ' an entry; e.g. overloads of 1 and 2 arguments with minArgCount 3 yield the one added
            ' last. An empty list leaves returnList empty.
            If returnList.Count = 0 AndAlso [overloads].Count > 0 Then returnList.Add([overloads]([overloads].Count - 1)) ' (to avoid a "list index out of bounds" error.)
        End Sub

        ''' <summary>
        ''' ReadPropVal ignores property names, so lines are taken strictly by position: name,
        ''' description, function type, method provider, method name, HasParamArray,
        ''' ApplicableContext and ArgCount. Only when ArgCount &gt; 0 do ArgNames, MethodTypes,
        ''' ArgSpecialTypes, KeyWords (only if some argument has the KeyWords special type) and
        ''' ArgDescriptions follow. Every list created here is tied to funcManagerCustom.
        ''' </summary>
        Friend Sub Read(ByVal sr As IO1.Rdr, ByVal funcManagerCustom As FunctionManagerCustom)
            Dim argSpecialTypeEnum As Type = GetType(FunctionArgSpecialTypeEnum)
            ' Both tag searches run before the loop, so the first iteration starts on the
            ' properties of the first block.
            sr.ReadUntilTag("<<Begin function metadata list")
            sr.ReadUntilTag("<<Begin function metadata") ' Presumably at least one metadata to read.
            Dim finished As Boolean

            Do Until finished
                Dim k As Integer
                Dim fm As New FunctionMetadata
                Dim functionDescription, helpTopicTitle As String
                Dim j, r As Integer
                Dim ol As FunctionOverloadList
                Dim strarr, strarr1 As String()
                ' The name line is read outside the Try, so a failure there leaves Read; failures
                ' further on are reported under this name.
                Dim functionName As String = ReadPropVal(sr)
                Try
                    ' A known name gets another overload in its existing list; otherwise the list
                    ' is created and registered at once, and it stays registered even if the rest
                    ' of this block fails.
                    If functions.ContainsKey(functionName) Then
                        ol = functions.Item(functionName)
                    Else
                        ol = New FunctionOverloadList(functionName, funcManagerCustom)
                        functions.Add(functionName, ol)
                    End If
                    fm.Description = ReadPropVal(sr)
                    ' Enum.Parse with a type and string is case-sensitive and throws on an unknown
                    ' member name; the exception is caught below and the block is skipped.
                    fm.FunctionType = [Enum].Parse(GetType(FunctionTypeEnum), ReadPropVal(sr))
                    fm.MethodProvider = FunctionManager.ParseType(ReadPropVal(sr))
                    fm.MethodName = ReadPropVal(sr)
                    fm.HasParamArray = Boolean.Parse(ReadPropVal(sr))
                    fm.ApplicableContext = [Enum].Parse(GetType(ApplicableContextEnum), ReadPropVal(sr))
                    k = Integer.Parse(ReadPropVal(sr))
                    fm.lArgCount = k
                    ' With zero arguments every per-argument array stays Nothing and no argument
                    ' lines are read.
                    If (fm.lArgCount > 0) Then
                        fm.lArgNames = New String(k - 1) {}
                        fm.ArgSpecialTypes = New FunctionArgSpecialTypeEnum(k - 1) {}
                        fm.MethodTypes = New Type(k - 1) {}
                        fm.ArgDescriptions = New String(k - 1) {}
                        fm.ArgHasKeyWords = New Boolean(k - 1) {}

                        ' lArgNames:
                        strarr = ReadPropVal(sr).Split(New Char() {"|"c})
                        ' Each per-argument line is split on '|' and must give exactly k parts;
                        ' e.g. 'x | y' gives the trimmed names x and y for k = 2, and any other
                        ' count throws and abandons this block.
                        If (strarr.Length <> k) Then
                            Throw New Exception(ol.Name & ", argCount = " & k.ToString & ": c <> ta ArgNames")
                        End If
                        For j = 0 To k - 1 : fm.lArgNames(j) = strarr(j).Trim() : Next j

                        ' MethodTypes:
                        strarr = ReadPropVal(sr).Split(New Char() {"|"c})
                        If (strarr.Length <> k) Then
                            Throw New Exception(ol.Name & ", argCount = " & k.ToString & ": c <> ta MethodTypes")
                        End If
                        For j = 0 To k - 1 : fm.MethodTypes(j) = FunctionManager.ParseType(strarr(j).Trim()) : Next j

                        ' ArgSpecialTypes:
                        strarr = ReadPropVal(sr).Split(New Char() {"|"c})
                        If (strarr.Length <> k) Then
                            Throw New Exception(ol.Name & ", argCount = " & k.ToString & ": c <> ta ArgSpecialTypes")
                        End If
                        For j = 0 To k - 1
                            fm.ArgSpecialTypes(j) = [Enum].Parse(argSpecialTypeEnum, strarr(j).Trim)
                            ' Any argument of the KeyWords special type sets the function-wide
                            ' flag, which decides whether a KeyWords line is read next.
                            If (fm.ArgSpecialTypes(j) = FunctionArgSpecialTypeEnum.KeyWords) Then
                                fm.HasKeyWordArgs = True
                                fm.ArgHasKeyWords(j) = True
                            End If
                        Next j

                        ' ArgKeyWords, if there are any:
                        If fm.HasKeyWordArgs Then
                            ' Entries stay Nothing for arguments without keywords, whatever text
                            ' is in their slot of the line.
                            fm.ArgKeyWords = New String(k - 1)() {}
                            strarr = ReadPropVal(sr).Split(New Char() {"|"c})
                            If (strarr.Length <> k) Then
                                Throw New Exception(ol.Name & ", argCount = " & k.ToString & ": c <> ta ArgKeyWords")
                            End If
                            For j = 0 To k - 1
                                If fm.ArgHasKeyWords(j) Then
                                    ' Keywords of one argument are comma-separated within its '|'
                                    ' slot; e.g. 'on, off | NotApplicable' gives argument 0 the
                                    ' keywords on and off and leaves argument 1 Nothing.
                                    strarr1 = strarr(j).Split(New Char() {","c})
                                    Dim kw = New String(strarr1.Length - 1) {}
                                    fm.ArgKeyWords(j) = kw
                                    For r = 0 To strarr1.Length - 1
                                        fm.ArgKeyWords(j)(r) = strarr1(r).Trim
                                    Next r
                                End If
                            Next j

                        End If

                        ' ArgDescriptions:
                        strarr = ReadPropVal(sr).Split(New Char() {"|"c})
                        If (strarr.Length <> k) Then
                            Throw New Exception(ol.Name & ", argCount = " & k.ToString & ": c <> ta ArgDescriptions")
                        End If
                        For j = 0 To k - 1 : fm.ArgDescriptions(j) = strarr(j).Trim() : Next j

                        ' Find the function method, if the current overload is (FunctionType = Primative):
                        If fm.FunctionType = FunctionTypeEnum.Primative Then
                            ' A primitive overload is looked up as a public static method of the
                            ' provider whose parameter types match MethodTypes; if nothing is
                            ' found, the block is rejected.
                            fm.MethodInfo = Reflection.GetMethod(fm.MethodProvider, fm.MethodName, fm.MethodTypes,
                                                      BindingFlags.FlattenHierarchy Or BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static)
                            If fm.MethodInfo Is Nothing Then
                                Throw New Exception("Method not found: " & fm.MethodName)
                            End If
                        End If
                    End If
                    ' Adding can still fail on a duplicate argument count or a different
                    ' ApplicableContext; the exception then skips the help topic as well.
                    sr.ReadUntilTag(">>End function metadata")
                    ol.Add(fm)

                    ' Title example: a function f with 1 argument gives f(1 argument), and with 3
                    ' arguments gives f(3 arguments).
                    helpTopicTitle = fm.FunctionName & "(" & fm.ArgCount.ToString & " argument"
                    If (fm.ArgCount > 1) Then
                        helpTopicTitle = helpTopicTitle & "s)"
                    Else
                        helpTopicTitle = helpTopicTitle & ")"
                    End If
                    ' The \b pairs are rich-text flags around the labels and argument names, and
                    ' vbLf pairs separate paragraphs.
                    functionDescription = "\bFunction:\b " & helpTopicTitle & vbLf & vbLf & "\bDescription:\b " & fm.Description & vbLf & vbLf
                    For j = 0 To k - 1
                        functionDescription = functionDescription & "Argument (" & (j + 1).ToString & "), \b" _
                            & fm.ArgNames(j) & "\b: " & fm.ArgDescriptions(j) & vbLf & vbLf
                    Next
                    lHelpTopics.Add(New HelpTopic(helpTopicTitle, functionDescription, My.Resources.Icon16_Function))

                Catch ex As Exception
                    ' A failure in one block is shown in a dialog and reading continues with the
                    ' next block, so one bad entry does not stop the rest of the list from
                    ' loading.
                    ExceptionDialog.Show(ex, functionName, "Unexpected Error")
                End Try

                If Not sr.ReadUntil("<<Begin function metadata") Then finished = True
            Loop
        End Sub

        ''' <summary>
        ''' Returns the trimmed text after the first '=' on the next line; e.g. 'ArgCount = 2' gives
        ''' '2'. A value containing '=' keeps everything after the first one, and a line without '='
        ''' is returned whole because IndexOf gives -1.
        ''' </summary>
        Private Shared Function ReadPropVal(ByVal sr As Rdr) As String
            Dim ln = sr.ReadLine
            Dim idx = ln.IndexOf("=")
            Return ln.Substring(idx + 1).Trim
        End Function

        ''' <summary>
        ''' Appends names to lst without clearing it. With no regex and context All, every key is
        ''' added unfiltered. Otherwise a name is kept when its list's context shares at least one
        ''' bit with the requested mask (e.g. masks 3 and 1 share a bit, 2 and 1 do not) and, if a
        ''' regex is given, the name matches it.
        ''' </summary>
        Public Sub RequestFunctionNames(ByVal rgx As Regex, ByVal applicableContext As ApplicableContextEnum, ByRef lst As List(Of String))
            If rgx Is Nothing AndAlso applicableContext = ApplicableContextEnum.All Then
                lst.AddRange(functions.Keys)
                Return
            End If
            ' Aliases are tested under their own key but with the context of the list they share.
            For Each kvp As KeyValuePair(Of String, FunctionMetadata.FunctionOverloadList) In functions
                If (CType(applicableContext, Integer) And CType(kvp.Value.ApplicableContext, Integer)) > 0 Then
                    If rgx Is Nothing OrElse rgx.IsMatch(kvp.Key) Then
                        lst.Add(kvp.Key)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Walks the help topics of FunctionManager.FunctionCollection, reporting each match, and
        ''' returns once cancellation is seen after a topic.
        ''' </summary>
        Public Sub Search(ByVal args As HelpSearchArgs) Implements IHelpProvider.Search
            '    : IHelpProvider interace method implementation.
            For Each ht As HelpTopic In FunctionManager.FunctionCollection.HelpTopics
                If args.TryMatch(ht) Then args.NotifyMatch(ht)
                If args.ProcessState.IsCanceled Then Return
            Next ht
        End Sub

        ''' <summary>
        ''' Only lists whose FunctionManagerCustom is the same object as the one passed (reference
        ''' comparison) are written, in key order, between the list tags that Read looks for.
        ''' </summary>
        Friend Sub Write(ByVal sw As StreamWriter, ByVal funcManagerCustom As FunctionManagerCustom)
            '   : Writes the metadata for custom functions to file.
            '
            sw.WriteLine("<<Begin function metadata list")
            ' Sorting makes the output order independent of dictionary order.
            Dim sortedNames() As String = functions.ToArrayKeys
            Array.Sort(sortedNames)
            For Each functionName As String In sortedNames
                Dim ol = functions.Item(functionName)
                If funcManagerCustom Is ol.FunctionManagerCustom Then FunctionOverloadList.Write(ol, sw)
            Next
            sw.WriteLine(">>End function metadata list")
        End Sub

    End Class

    ''' <summary>
    ''' Holds the overloads of one function name, one per argument count, all sharing one
    ''' ApplicableContext, and records which custom function manager owns them.
    ''' </summary>
    Friend Class FunctionOverloadList
        Implements IEnumerable(Of FunctionMetadata)

        ' Member variables:
        Private lApplicableContext As ApplicableContextEnum
        Private lFunctionManagerCustom As FunctionManagerCustom
        Private lIsCustom As Boolean
        Private lName As String
        Private metadataList As List(Of FunctionMetadata)

        ' Constructor:
        Public Sub New(ByVal listName As String, ByVal managerCustom As FunctionManagerCustom)
            metadataList = New List(Of FunctionMetadata)
            lName = listName
            lFunctionManagerCustom = managerCustom
            ' IsCustom is fixed at construction: any non-null manager makes the list custom.
            lIsCustom = (Not managerCustom Is Nothing)
        End Sub

        ' Properties:
        Public ReadOnly Property ApplicableContext As ApplicableContextEnum
            '   : The contexts in which the function overload list is applicable.
            '      It is taken from the first metadata added to the list; all
            '      further metadata must have the same ApplicableContext value.
            Get
                Return lApplicableContext
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return metadataList.Count
            End Get
        End Property

        Public ReadOnly Property FunctionManagerCustom As FunctionManagerCustom
            '    : Reference back to the FunctionManagerCustom object that contains the custom function/variable.
            '      Null if the function is predefined.
            Get
                Return lFunctionManagerCustom
            End Get
        End Property

        Public ReadOnly Property IsCustom As Boolean
            Get
                Return lIsCustom
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As FunctionMetadata
            Get
                Return metadataList.Item(index)
            End Get
        End Property

        Public ReadOnly Property Name As String
            '     : The name of the overload list.
            Get
                Return lName
            End Get
        End Property

        ' Methods:
        Public Sub Add(ByVal fm As FunctionMetadata)
            ' Rejects any overload whose argument count equals an existing one, whether or not it
            ' takes a param array; e.g. a fixed 2-argument overload and a param-array overload
            ' declaring 2 cannot coexist.
            For Each fm1 As FunctionMetadata In metadataList
                If (fm1.lArgCount = fm.lArgCount) Then Throw New Exception(lName & ", duplicate ArgCount = " & fm1.lArgCount.ToString)
            Next
            ' None counts as unset: the first metadata fixes the list's context, and every later
            ' one must match it exactly.
            If lApplicableContext = ApplicableContextEnum.None Then
                lApplicableContext = fm.ApplicableContext
            ElseIf Not lApplicableContext = fm.ApplicableContext Then
                Throw New Exception(lName & ", ApplicableContext not consistent for all function metadata.")
            End If
            ' This back-reference supplies the name used by FunctionName, GetDescription,
            ' GetNameWithArgs and ToString.
            fm.OverloadList = Me
            metadataList.Add(fm)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of FunctionMetadata) Implements IEnumerable(Of FunctionMetadata).GetEnumerator
            ' Enumerates in the order added, which is the order GetFunctionMetadata and
            ' GetOverloads test overloads.
            Return DirectCast(metadataList.GetEnumerator, IEnumerator(Of FunctionMetadata))
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return DirectCast(metadataList.GetEnumerator, IEnumerator)
        End Function

        Public Sub Remove(ByVal fm As FunctionMetadata)
            ' Clears the back-reference, so the removed metadata can no longer report its name;
            ' the list's ApplicableContext is kept even if the list becomes empty.
            fm.OverloadList = Nothing
            metadataList.Remove(fm)
        End Sub

        ''' <summary>
        ''' Emits each metadata in the line order Read expects, because Read matches values by
        ''' position and not by key. Each block is preceded by a running index line (1, 2, ...), and
        ''' the list ends with a line of 200 dashes.
        ''' </summary>
        Public Shared Sub Write(ByVal ol As FunctionOverloadList, ByVal sw As StreamWriter)
            '   : Writes the metadata for an overload list.
            Dim functionArgDescriptions As String
            Dim argList As String
            Dim functionArgSpecialTypes As String
            Dim paramDescriptions As String
            Dim paramList As String
            Dim i As Integer

            ' Loop through the metadata in the overload list:
            For Each fm As FunctionMetadata In ol
                i = i + 1
                sw.WriteLine(i.ToString)
                sw.WriteLine("<<Begin function metadata")
                sw.WriteLine("Function name = " & fm.FunctionName)
                sw.WriteLine("Function description = " & fm.Description)
                sw.WriteLine("Function type = " & fm.FunctionType.ToString)
                sw.WriteLine("Method provider = " & fm.MethodProvider.Name)
                sw.WriteLine("Method name = " & fm.MethodName)
                sw.WriteLine("HasParamArray = " & fm.HasParamArray.ToString)
                sw.WriteLine("ApplicableContext = " & fm.ApplicableContext.ToString)
                sw.WriteLine("ArgCount = " & fm.lArgCount.ToString)
                ' Write the properties:
                If fm.lArgCount > 0 Then
                    argList = ""
                    functionArgSpecialTypes = ""
                    functionArgDescriptions = ""
                    paramList = ""
                    paramDescriptions = ""
                    ' Write argument list for current metadata:
                    For j As Integer = 0 To fm.lArgCount - 1
                        argList = argList & fm.lArgNames(j)
                        ' Expression-defined functions have no method parameter types, so their
                        ' slot gets the text NotApplicable.
                        If (fm.FunctionType = FunctionTypeEnum.Primative) Then
                            paramList = paramList & fm.MethodTypes(j).Name
                        Else
                            paramList = paramList & "NotApplicable"
                        End If
                        functionArgSpecialTypes = functionArgSpecialTypes & fm.ArgSpecialTypes(j).ToString
                        functionArgDescriptions = functionArgDescriptions & fm.ArgDescriptions(j)
                        If fm.ArgHasKeyWords(j) Then
                            Dim s As String
                            For Each s In fm.ArgKeyWords(j)
                                paramDescriptions = paramDescriptions & s & ", "
                            Next
                            ' Drops the trailing ', ' after the last keyword; e.g. keywords on and
                            ' off give 'on, off'.
                            paramDescriptions = paramDescriptions.Substring(0, paramDescriptions.Length - 2)
                        Else
                            paramDescriptions = paramDescriptions & "NotApplicable"
                        End If

                        If j < fm.lArgCount - 1 Then
                            argList = argList & " | "
                            functionArgSpecialTypes = functionArgSpecialTypes & " | "
                            functionArgDescriptions = functionArgDescriptions & " | "
                            paramList = paramList & " | "
                            paramDescriptions = paramDescriptions & " | "
                        End If
                    Next j
                    sw.WriteLine("ArgNames = " & argList)
                    sw.WriteLine("MethodTypes = " & paramList)
                    sw.WriteLine("SpecialArgTypes = " & functionArgSpecialTypes)
                    ' The KeyWords line is written only when some argument has keywords, the same
                    ' condition under which Read expects it.
                    If fm.HasKeyWordArgs Then
                        sw.WriteLine("KeyWords = " & paramDescriptions)
                    End If
                    sw.WriteLine("ArgDescriptions = " & functionArgDescriptions)
                End If
                sw.WriteLine(">>End function metadata")
                sw.WriteLine("")
            Next fm

            ' Write a separator after the metadata:
            sw.WriteLine("-".PadRight(200, "-"c))
        End Sub

    End Class

End Class
End Namespace
