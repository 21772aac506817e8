' Binds a single symbol name, with an optional "prefix: " comment and "// suffix" comment, to an
' object whose properties are read through reflection. Setting InputString runs Parse, which
' splits off the comments, validates the symbol text and links this expression to the symbol
' definition of its expression system as an assigning expression. Changes to the input, the bound
' object or the owning system re-evaluate that system when it is persistent and auto-evaluating.
' Evaluate(propertyName, ...) converts the property value of the bound object into a GeneralValue.
' A shared registry of type/property-name arrays supplies name lists for objects, and Layout
' measures the atoms that Draw then paints from left to right.
Imports System.Drawing
Imports System.Text.RegularExpressions

Namespace MathExpressions
Public Class ObjRefExpression
    Implements IExpression
    Implements IMathExpression
    Implements IAssigningExpression

    ''' <summary>
    ''' Built from the input up to and including the first ": ", or from the text after "//" for the
    ''' suffix; Nothing when that part is absent or after ClearParsedData.
    ''' </summary>
    Private atomPrefixComment As AtomComment
    Private atomSuffixComment As AtomComment

    ''' <summary>
    ''' Set only by a successful Parse, so it is non-null whenever lIsValid is True; Layout and Draw
    ''' dereference it on that basis.
    ''' </summary>
    Private lAtomSymbol As AtomSymbol = Nothing

    Private lExpressionSystem As ExpressionSystem
    Private lInputString As String = ""
    ''' <summary>
    ''' Decides whether Parse looks up a symbol definition and whether changes trigger evaluation of
    ''' the owning system; SetExpressionSystem forces None when there is no system.
    ''' </summary>
    Private lExpressionSystemMemberType As ExpressionSystemMemberTypeEnum
    ''' <summary>
    ''' Taken from the shared counter in the constructor, so each instance gets the next number in
    ''' creation order; shown by ToString.
    ''' </summary>
    Private lHandle As Long

    ' characters flagged at illegal inputStr characters.
    Public Const illegalChars As String = ". ()[]+-*^=?><,;:&"

    Private lIsUserEditing As Boolean
    Private lIsValid As Boolean
    ''' <summary>
    ''' While set, its Changed event is handled by Object_Changed, which forwards to
    ''' NotifyEvaluationChanged.
    ''' </summary>
    Private lObject As IRaisesObjectChangedEvent
    Private lRenderTextMode As RenderTextModeEnum = RenderTextModeEnum.Auto
    Private lSpellCheckCharRanges As CharacterRange()
    Private lValidationLog As String

    Private Shared nextHandle As Long = 1
    ''' <summary>
    ''' Keys are exact types, but GetPropertyNames and RequestPropertyNames match every key
    ''' assignable from an object's type, so names registered for a base type also apply to derived
    ''' objects.
    ''' </summary>
    Private Shared propertyNamesRegistry As New Dictionary(Of Type, String())   ' holds references to property sets in the form of type/string array dictionary of type/property names arrays

    Public Event EvaluationChanged As EventHandler Implements IExpression.EvaluationChanged
    Public Event Parsed As EventHandler Implements IMathExpression.Parsed
    Public Event RenderModeChanged As EventHandler Implements IExpression.RenderModeChanged


    ' ************************************************************************************************************
    ' Leave public, needed for IExpression interface
    ' ************************************************************************************************************

    Public ReadOnly Property AssignedSymbol As String Implements IMathExpression.AssignedSymbol
        Get
            ' Empty string when no symbol was parsed, for example after an invalid or blank input.
            Return If(lAtomSymbol Is Nothing, "", lAtomSymbol.Symbol)
        End Get
    End Property

    Friend ReadOnly Property AtomSymbol As AtomSymbol
        Get
            Return lAtomSymbol
        End Get
    End Property

    Friend ReadOnly Property ExpressionSystem As IExpressionSystem Implements IExpression.ExpressionSystem
        Get
            Return lExpressionSystem
        End Get
    End Property

    ''' <summary>
    ''' Explicit interface implementation returning the same system typed for IMathExpression.
    ''' </summary>
    Private ReadOnly Property ExpressionSystem1 As IMathExpressionSystem Implements IMathExpression.ExpressionSystem
        Get
            Return lExpressionSystem
        End Get
    End Property

    Public ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IMathExpression.ExpressionSystemMemberType
        Get
            Return lExpressionSystemMemberType
        End Get
    End Property

    Friend ReadOnly Property ExpressionType As ExpressionTypeEnum Implements IExpression.ExpressionType
        Get
            Return ExpressionTypeEnum.ObjRefExpression
        End Get
    End Property

    Public ReadOnly Property Handle As Long Implements IMathExpression.Handle
        Get
            Return lHandle
        End Get
    End Property

    Public ReadOnly Property HasReqeustForValue As Boolean Implements IMathExpression.HasReqeustForValue
        Get
            Return False
        End Get
    End Property

    Public Property InputString As String Implements IExpression.InputString
        Get
            Return lInputString
        End Get
        Set(value As String)
            ' Assigning the same text returns early, so no re-parse, no Parsed event and no
            ' evaluation happen.
            If lInputString = value Then Exit Property
            lInputString = value
            ' Parsing comes first so that the system evaluates against the new symbol link.
            Parse()
            If (ExpressionSystem IsNot Nothing) AndAlso (ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent) AndAlso _
                            (ExpressionSystem.AutoEvaluate) Then ExpressionSystem.Evaluate()
        End Set
    End Property

    ''' <summary>
    ''' Mirrors validity, since this expression computes no value of its own.
    ''' </summary>
    Public ReadOnly Property IsEvaluated As Boolean Implements IExpression.IsEvaluated
        Get
            Return lIsValid
        End Get
    End Property

    Public ReadOnly Property IsEvaluating As Boolean Implements IMathExpression.IsEvaluating
        Get
            Return False
        End Get
    End Property

    Public Property IsUserEditing As Boolean Implements IExpression.IsUserEditing
        Get
            Return lIsUserEditing
        End Get
        Set(value As Boolean)
            lIsUserEditing = value
            ' Editing state can change how the expression renders, so the cached layout is
            ' discarded.
            isLayoutUpdated = False
            RaiseEvent RenderModeChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property IsValid As Boolean Implements IExpression.IsValid
        Get
            Return lIsValid
        End Get
    End Property

    Public Property [Object] As IRaisesObjectChangedEvent
        Get
            Return lObject
        End Get
        Set(value As IRaisesObjectChangedEvent)
            ' Returning early for the same instance keeps the Changed handler from being attached
            ' twice.
            If value Is lObject Then Exit Property
            ' The old object is unhooked before the new one is hooked, so only the current
            ' object's Changed events reach this expression.
            If lObject IsNot Nothing Then RemoveHandler DirectCast(lObject, IRaisesObjectChangedEvent).Changed, AddressOf Object_Changed
            lObject = value
            If lObject IsNot Nothing Then AddHandler DirectCast(lObject, IRaisesObjectChangedEvent).Changed, AddressOf Object_Changed
            ' Listeners are told before the system re-evaluates.
            RaiseEvent EvaluationChanged(Me, New EventArgs)
            If (ExpressionSystem IsNot Nothing) AndAlso (ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent) AndAlso _
                           (ExpressionSystem.AutoEvaluate) Then ExpressionSystem.Evaluate()
        End Set
    End Property

    ''' <summary>
    ''' Compact array rendering does not apply here; the getter is always False and the setter
    ''' ignores the value.
    ''' </summary>
    Public Property RenderArrayCompact As Boolean Implements IExpression.RenderArrayCompact
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property RenderTextMode As RenderTextModeEnum Implements IExpression.RenderTextMode
        Get
            Return lRenderTextMode
        End Get
        Set(value As RenderTextModeEnum)
            If value = lRenderTextMode Then Exit Property

            lRenderTextMode = value
            ' The comment atoms take the same mode, converted to TextRenderer.RenderModeEnum by
            ' underlying numeric value.
            If atomPrefixComment IsNot Nothing Then atomPrefixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
            If atomSuffixComment IsNot Nothing Then atomSuffixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
            isLayoutUpdated = False
            RaiseEvent RenderModeChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property SpellCheckCharRanges As CharacterRange() Implements IMathExpression.SpellCheckCharRanges
        Get
            Return lSpellCheckCharRanges
        End Get
    End Property

    Friend ReadOnly Property SymbolAssigned As String
        Get
            Return If(lAtomSymbol Is Nothing, "", lAtomSymbol.Symbol)
        End Get
    End Property

    Public ReadOnly Property ValidationLog As String Implements IExpression.ValidationLog
        Get
            Return lValidationLog
        End Get
    End Property

    ''' <summary>
    ''' Resets all parse results to the invalid state. The layout-suppression flag is saved and
    ''' restored, so layout stays blocked during the reset and a caller that had already suppressed
    ''' it is not unblocked. When removeSymbolDependencies is True, the link to the symbol
    ''' definition is dropped first.
    ''' </summary>
    Private Shared Sub ClearParsedData(ox As ObjRefExpression, removeSymbolDependencies As Boolean)
        Dim ignorePrevState = ox.ignoreLayoutRequest

        If Not ignorePrevState Then ox.ignoreLayoutRequest = True
        ' Must run before lAtomSymbol is cleared, because RemoveSymbolDependencies reads the
        ' symbol's definition from it.
        If removeSymbolDependencies Then ox.RemoveSymbolDependencies()

        ox.lAtomSymbol = Nothing
        ox.atomPrefixComment = Nothing
        ox.atomSuffixComment = Nothing

        ox.lIsValid = False
        ox.isLayoutUpdated = False
        ox.lValidationLog = ""
        ox.lSpellCheckCharRanges = Nothing
        ox.ignoreLayoutRequest = ignorePrevState
    End Sub

    ''' <summary>Not required here: obj ref expression is resolved, and only evaluation of the reference is required prior to using in other expressions.</summary>
    Public Function Evaluate() As Boolean Implements IMathExpression.Evaluate
        ' For this type of item, object evaluation ref is called explicitly, since a property name must be specified.
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Returns False without touching errorMessage when the system suppresses evaluation. Otherwise
    ''' it delegates to the shared overload with the bound object.
    ''' </summary>
    Public Function Evaluate(propertyName As String, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
        If lExpressionSystem IsNot Nothing AndAlso lExpressionSystem.SuppressEvaluation Then Return False

        If lObject Is Nothing Then
            errorMessage = "Reference to null object."
            Return False
        End If
        Return Evaluate(lObject, propertyName, returnValue, errorMessage)
    End Function

    ''' <summary>
    ''' Reads propertyName from obj by reflection and stores the value in returnValue according to
    ''' its type code. For example, an Int32 property holding 5 becomes the number 5.0 with the
    ''' units from the property's attribute. A property whose value is Nothing is reported as an
    ''' invalid name, because a null result cannot be told apart from a missing property.
    ''' </summary>
    Public Shared Function Evaluate(obj As Object, propertyName As String, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
        If obj Is Nothing Then
            errorMessage = "Reference to null object."
            Return False
        End If
        Dim pi As System.Reflection.PropertyInfo = Nothing
        Dim outputValue = Reflection.GetPropertyValue(obj, propertyName, pi, Nothing, Nothing)

        If outputValue Is Nothing Then
            errorMessage = "Property name not valid."
            Return False
        End If

        Dim tp As Type = outputValue.GetType
        ' Type codes not listed, such as Decimal, Char or DateTime, fall through to the error
        ' message below.
        Select Case Type.GetTypeCode(tp)
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.SByte, _
                TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64, _
                TypeCode.Single, TypeCode.Double
                GeneralValue.SetNumberAndUnits(returnValue, CDbl(outputValue), Units.GetUnitsFromAttribute(obj, pi))
                Return True

            Case TypeCode.Boolean
                returnValue.Boolean = CBool(outputValue)
                Return True

            Case TypeCode.String
                returnValue.Text = CStr(outputValue)
                Return True

            Case TypeCode.Object

                ' A vector becomes a column array. RowBound is the upper index, so a vector with
                ' RowBound 2 gives a 3x1 array, and every element gets the property's single unit.
                If GetType(VectorBase).IsAssignableFrom(tp) Then
                    Dim vec As VectorBase = CType(outputValue, VectorBase)
                    Dim u = Units.GetUnitsFromAttribute(obj, pi) ' all array elements use same units.
                    Dim x(vec.RowBound, 0) As GeneralValue
                    For i = 0 To vec.RowBound
                        x(i, 0) = GeneralValue.GetNew(vec(i), u)
                    Next i
                    returnValue.Array = x
                    Return True

                ElseIf GetType(Matrix).IsAssignableFrom(tp) Then
                    Dim m As Matrix = CType(outputValue, Matrix)
                    Dim u = Units.GetUnitsFromAttribute(obj, pi) ' for now we only consider property value fixed units. Could be enhanced with array of units.
                    ' Each matrix element is copied with the same units; a matrix with RowBound 1
                    ' and ColumnBound 2 gives a 2x3 array.
                    Dim x(m.RowBound, m.ColumnBound) As GeneralValue
                    For i = 0 To m.RowBound
                        For j = 0 To m.ColumnBound
                            x(i, j) = GeneralValue.GetNew(m(i, j), u)
                        Next j
                    Next i
                    returnValue.Array = x
                    Return True

                ElseIf GetType(IList(Of Vector2d)).IsAssignableFrom(tp) Then
                    Dim listOfVectors As IList(Of Vector2d) = CType(outputValue, IList(Of Vector2d))
                    Dim elementType = GetType(GeneralValue)
                    Dim u = Units.GetUnitsFromAttribute(obj, pi)
                    Dim x(listOfVectors.Count - 1, 0) As GeneralValue
                    For i = 0 To listOfVectors.Count - 1
                        Dim vec As Vector2d = listOfVectors(i)
                        Dim y(1, 0) As GeneralValue
                        For j = 0 To 1
                            y(j, 0) = GeneralValue.GetNew(vec(j), u)
                        Next j
                        x(i, 0) = New GeneralValue
                        x(i, 0).Array = y
                    Next i
                    returnValue.Array = x
                    Return True
                End If

        End Select
        ' Reached for object types that are not a vector, matrix or list of Vector2d, and for any
        ' unlisted type code.
        errorMessage = "Property return type '" & tp.Name & "'  not valid."
        Return False
    End Function

    Private lNumberFormat As String = "auto"

    ''' <summary>Needed by at least the IOxInteraction interface, which represents a element or cell in a list sequence.</summary>
    Public Function GetNumberFormat(n As Double) As String Implements IRenderToString.GetNumberFormat
        ' With "auto", the format is chosen per value by Math1.NumberFormat; any other stored
        ' format string is returned unchanged.
        If lNumberFormat = "auto" Then Return Math1.NumberFormat(n) Else Return lNumberFormat
    End Function

    ''' <summary>
    ''' Returns Nothing for a null object. Otherwise it concatenates the name arrays of every
    ''' registered type assignable from the object's type, in dictionary key order, so overlapping
    ''' registrations can yield duplicate names.
    ''' </summary>
    Public Shared Function GetPropertyNames(obj As Object) As List(Of String)
        If obj Is Nothing Then Return Nothing
        Dim lst As New List(Of String)({})
        Dim tp = obj.GetType

        For Each x In propertyNamesRegistry.Keys
            If x.IsAssignableFrom(tp) Then
                lst.AddRange(propertyNamesRegistry(x))
            End If
        Next x
        Return lst
    End Function

    ''' <summary>
    ''' Exact key match only, unlike GetPropertyNames, which also accepts base types.
    ''' </summary>
    Public Shared Function HasPropertyNames(tp As Type) As Boolean
        Return propertyNamesRegistry.ContainsKey(tp)
    End Function

    Public Sub New()
        lHandle = nextHandle
        nextHandle += 1
    End Sub

    ''' <summary>
    ''' Called when the bound object changes: listeners are notified, then a persistent,
    ''' auto-evaluating owning system is re-evaluated.
    ''' </summary>
    Friend Sub NotifyEvaluationChanged()
        RaiseEvent EvaluationChanged(Me, New EventArgs)
        If (ExpressionSystem IsNot Nothing) AndAlso (ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent) AndAlso _
                            (ExpressionSystem.AutoEvaluate) Then ExpressionSystem.Evaluate()
    End Sub

    Private Sub Object_Changed(sender As Object, e As ObjectChangedEventArgs)
        NotifyEvaluationChanged()
    End Sub

    ''' <summary>
    ''' Example: "Beam: b1 // main beam" yields the prefix "Beam: ", the suffix " main beam" and the
    ''' symbol "b1", with spell-check ranges (0,4) and (11,10). The second range starts at 4+2+3+2,
    ''' because commentStart 3 is counted within the text after the prefix.
    ''' </summary>
    Private Sub Parse()
        Dim ignorePrevState = ignoreLayoutRequest
        ' Layout requests are ignored while parse state is half-built; the prior flag is restored
        ' at terminate.
        If Not ignorePrevState Then ignoreLayoutRequest = True

        ' Empty input drops the symbol link at once, since no new symbol will replace it.
        If lInputString = "" Then
            clearParsedData(Me, True)
            GoTo terminate
        End If

        Dim tempSymbol As AtomSymbol = Nothing
        Dim symbolDefsRemoved As SymbolDefinition() = Nothing
        ' The previous symbol is kept so that its definition can be compared with the new one, and
        ' the assigning-expression link is only moved when the definition actually changes.
        If lAtomSymbol IsNot Nothing Then
            tempSymbol = lAtomSymbol
        End If

        ' Dependencies are not removed here; the old link is handled by the comparison below or at
        ' terminate.
        clearParsedData(Me, False)

        ' check for atomPrefixComment ...
        Dim s = lInputString
        ' Only the first ": " is split off; any later colon stays in the text and fails the
        ' illegal-character check.
        Dim colonPos = s.IndexOf(": ")
        If colonPos <> -1 Then
            atomPrefixComment = New AtomComment(Me, s.Substring(0, colonPos + 2))   ' ': ' offset = 2
            s = s.Substring(colonPos + 2)   ' rest of string.
        End If

        ' Input made only of a prefix, such as "Note: ", leaves nothing to parse.
        If s = "" Then
            lValidationLog = "Blank entry."
            GoTo terminate
        End If

        ' This index is relative to s after the prefix was removed, which is why the spell-check
        ' ranges add colonPos + 2.
        Dim commentStart = s.IndexOf("//")
        Dim trimmedInput As String
        If commentStart = -1 Then
            trimmedInput = s
        Else
            atomSuffixComment = New AtomComment(Me, s.Substring(commentStart + 2))
            trimmedInput = s.Substring(0, commentStart)   ' return text before token '//'
        End If

        ' Set char ranges for spell checking
        If colonPos > 0 AndAlso commentStart > 0 Then
            ' text before ': ' and after '//'.
            lSpellCheckCharRanges = {New CharacterRange(0, colonPos), _
                New CharacterRange(colonPos + 2 + commentStart + 2, lInputString.Length - colonPos - 2 - commentStart - 2)}
        ElseIf colonPos < 0 AndAlso commentStart > 0 Then
            ' text after '//'.
            lSpellCheckCharRanges = {New CharacterRange(commentStart + 2, lInputString.Length - commentStart - 2)}
        ElseIf colonPos > 0 AndAlso commentStart < 0 Then
            ' text before ': '.
            lSpellCheckCharRanges = {New CharacterRange(0, colonPos)}
        Else
            ' No ranges are produced without comments, or when ": " or "//" sits at index 0,
            ' because the tests above use > 0.
            lSpellCheckCharRanges = Nothing
        End If

        ' Trimming before the check lets surrounding spaces pass while spaces inside the name are
        ' rejected.
        trimmedInput = trimmedInput.Trim
        For Each ch As Char In illegalChars
            If trimmedInput.Contains(CStr(ch)) Then
                lValidationLog = "Symbol contains an invalid character '" & CStr(ch) & "'."
                GoTo terminate
            End If
        Next ch

        ' Text such as "  // note" is empty once the comment is removed and the rest is trimmed.
        If trimmedInput = "" Then
            lValidationLog = "Blank entry."
            GoTo terminate
        End If

        ' The first character decides the atom type; any type other than Symbol makes the whole
        ' input invalid.
        Dim c = trimmedInput.Chars(0)
        Select Case Atom.GetAtomType(c)
            Case AtomTypeEnum.Symbol
                lAtomSymbol = New AtomSymbol(Me, trimmedInput)

                ' Symbol def (non-zero value) members of persistent expressions system have priority, unless the expression is a temporary one.
                If Not lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None AndAlso _
                    Not lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.ReadOnly Then
                    ' Only members other than None and ReadOnly look up a definition;
                    ' lExpressionSystem is non-null here because SetExpressionSystem sets the type
                    ' to None whenever the system is Nothing. The expression is added as an
                    ' assigning expression when there was no previous symbol or when its
                    ' definition differs from the new one.
                    lAtomSymbol.SymbolDef = lExpressionSystem.GetSymbolDefinition(trimmedInput)

                    ' add IAssigningExpression if assigned def is not the same as the symbol's def.
                    If tempSymbol Is Nothing OrElse Not tempSymbol.SymbolDef Is lAtomSymbol.SymbolDef Then _
                        SymbolDefinition.AddAssigningExpression(lAtomSymbol.SymbolDef, Me)
                End If

                ' remove IAssigningExpression only if symbol's def di not exist OR symbol's def is not the same.
                If Not (tempSymbol Is Nothing OrElse tempSymbol.SymbolDef Is Nothing) Then
                    ' The old definition loses this expression only when the new symbol resolved
                    ' to a different definition, so re-parsing the same name keeps the link
                    ' unchanged.
                    If lAtomSymbol Is Nothing OrElse Not lAtomSymbol.SymbolDef Is tempSymbol.SymbolDef Then
                        SymbolDefinition.RemoveAssigningExpression(tempSymbol.SymbolDef, Me)
                    End If
                End If

                lValidationLog = "OK"
                lIsValid = True

            Case Else
                lValidationLog = "The symbol '" & trimmedInput & "' is not valid."

        End Select
terminate:
        ' Every failed parse releases the previous symbol's definition, because only the success
        ' path above transfers the link.
        If Not lIsValid AndAlso tempSymbol IsNot Nothing AndAlso tempSymbol.SymbolDef IsNot Nothing Then SymbolDefinition.RemoveAssigningExpression(tempSymbol.SymbolDef, Me)
        ignoreLayoutRequest = ignorePrevState
        ' Raised on every path, after layout requests are allowed again.
        RaiseEvent Parsed(Me, New EventArgs)
    End Sub

    ''' <summary>Clears the symbol as pre-registered by the parsing of the expression input string during a previous CheckValidity call.</summary>
    Friend Sub RemoveSymbolDependencies() Implements IExpression.RemoveSymbolDependencies
        ' Without a system nothing is removed, and read-only members are skipped.
        If lExpressionSystem IsNot Nothing Then
            If lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.ReadOnly Then Exit Sub
            If lAtomSymbol IsNot Nothing AndAlso lAtomSymbol.SymbolDef IsNot Nothing Then
                SymbolDefinition.RemoveAssigningExpression(lAtomSymbol.SymbolDef, Me)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Dictionary.Add throws if the type is already registered, so each type can be registered
    ''' once; otherwise the result is always True.
    ''' </summary>
    Public Shared Function RegisterPropertyNames(tp As Type, propertyNames As String()) As Boolean
        propertyNamesRegistry.Add(tp, propertyNames)    ' adds name string array to type/string() dictionary.
        Return True
    End Function

    ''' <summary>
    ''' With no regex, every registered name is appended; otherwise only matching names are
    ''' appended. The result is True when at least one key was processed without a regex, or when at
    ''' least one name matched. lst must already exist, since it is not created here.
    ''' </summary>
    Public Shared Function RequestAllPropertyNames(rgx As Regex, ByRef lst As List(Of String)) As Boolean
        Dim stat As Boolean
        For Each key In propertyNamesRegistry.Keys
            If rgx Is Nothing Then
                stat = True
                lst.AddRange(propertyNamesRegistry(key))
            Else
                For Each itm In propertyNamesRegistry(key)
                    If rgx.IsMatch(itm) Then
                        lst.Add(itm, False)
                        stat = True
                    End If
                Next itm
            End If
        Next key

        Return stat
    End Function

    ''' <summary>
    ''' Like RequestAllPropertyNames, but limited to registered types assignable from obj's type; a
    ''' null object returns False and leaves lst unchanged.
    ''' </summary>
    Public Shared Function RequestPropertyNames(obj As Object, rgx As Regex, ByRef lst As List(Of String)) As Boolean
        If obj Is Nothing Then Return False
        Dim tp = obj.GetType

        Dim stat As Boolean
        For Each key In propertyNamesRegistry.Keys
            If key.IsAssignableFrom(tp) Then
                If rgx Is Nothing Then
                    stat = True
                    lst.AddRange(propertyNamesRegistry(key))
                Else
                    For Each itm In propertyNamesRegistry(key)
                        If rgx.IsMatch(itm) Then
                            lst.Add(itm, False)
                            stat = True
                        End If
                    Next itm
                End If
            End If
        Next key

        Return stat
    End Function

    ''' <summary>Sets the expression system that owns this expression, and its persistence type.</summary>
    Public Sub SetExpressionSystem(xs As ExpressionSystem, memberType As ExpressionSystemMemberTypeEnum) Implements IMathExpression.SetExpressionSystem
        ' Same system and same member type: nothing to do.
        If lExpressionSystem Is xs AndAlso memberType = lExpressionSystemMemberType Then Exit Sub

        Dim priorXS = lExpressionSystem
        Dim prevType = lExpressionSystemMemberType
        ' A persistent member leaves its old system's collection when it moves to another system
        ' or stops being persistent.
        If lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent AndAlso _
                (Not lExpressionSystem Is xs OrElse Not memberType = ExpressionSystemMemberTypeEnum.Persistent) Then
            lExpressionSystem.Remove(Me)
        End If

        ' Clear the potentially changed member exposure
        If lIsValid Then ClearParsedData(Me, True)

        ' Valid parse data was cleared just above, together with its symbol link, because that
        ' definition came from the old system.
        lExpressionSystem = xs
        lExpressionSystemMemberType = memberType

        If lExpressionSystem Is Nothing Then
            ' With no system, Parse is not re-run, so the expression stays invalid until
            ' InputString changes.
            lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None

        Else
            If lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then lExpressionSystem.AddExpression(Me)
            ' Re-parsing looks up the symbol definition in the new system.
            Parse()

        End If
        ' evaluate new xs and old xs if member of prior xs.
        If priorXS IsNot Nothing AndAlso prevType = ExpressionSystemMemberTypeEnum.Persistent AndAlso priorXS.AutoEvaluate Then priorXS.Evaluate()
        ' The old and new systems are evaluated separately, each only when it was or is the
        ' persistent, auto-evaluating owner.
        If (xs IsNot Nothing) AndAlso (memberType = ExpressionSystemMemberTypeEnum.Persistent) AndAlso _
            (xs.AutoEvaluate) Then xs.Evaluate()
    End Sub

    Friend ReadOnly Property SymbolDefAssigned As SymbolDefinition Implements IExpression.SymbolDefAssigned
        Get
            If lAtomSymbol Is Nothing Then Return Nothing Else Return lAtomSymbol.SymbolDef
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Example: handle 1234 with input "b1" and no object gives "ox(1,234) b1 (no object)"; the
        ' group separator follows the current culture.
        Dim s As String = "ox(" & lHandle.ToString("#,##0") & ") " & lInputString
        If lObject Is Nothing Then
            s = s & " (no object)"
        Else
            s = s & ", object: " & lObject.ToString
        End If

        Return s
    End Function

    Private lAscent As Single
    Private lFontFamily As FontFamily = New FontFamily("Times New Roman")
    Private lFontSize As Single = 12.0F
    ''' <summary>
    ''' While True, Layout returns at once; isLayoutUpdated caches the last layout until input,
    ''' mode, font or editing state changes.
    ''' </summary>
    Private ignoreLayoutRequest As Boolean
    Private isLayoutUpdated As Boolean
    ''' <summary>
    ''' The default width of 0.4 matches SetFont's rule of font size / 30 for the default size of
    ''' 12.
    ''' </summary>
    Private pen As Pen = New Pen(Brushes.Black, 0.4)

    Private lSize As SizeF

    Friend Shared stringFormat As StringFormat

    Public ReadOnly Property Ascent As Single Implements IMathExpression.Ascent
        Get
            Return lAscent
        End Get
    End Property

    Public ReadOnly Property Descent As Single Implements IMathExpression.Descent
        Get
            ' Derived as total height minus ascent, so it is only current after Layout.
            Return lSize.Height - lAscent
        End Get
    End Property

    Public ReadOnly Property FontFamily As FontFamily Implements IMathExpression.FontFamily
        Get
            Return lFontFamily
        End Get
    End Property

    Public ReadOnly Property FontSize As Single Implements IMathExpression.FontSize
        Get
            Return lFontSize
        End Get
    End Property

    Public Property Height As Single Implements IMathExpression.Height
        Get
            Return lSize.Height
        End Get
        Friend Set(ByVal value As Single)
            lSize.Height = value
        End Set
    End Property

    ''' <summary>
    ''' Lays out first (a no-op when cached), then draws each atom with the given color, moving
    ''' anchor.X by each width. PointF is a structure passed by value, so the caller's point does
    ''' not move.
    ''' </summary>
    Private Sub IMathExpression_Draw(g As Graphics, anchor As PointF, color As Color) Implements IMathExpression.Draw
        Layout(g)
        Me.pen.Color = color

        If lIsValid Then
            If atomPrefixComment IsNot Nothing Then
                With atomPrefixComment
                    .Draw(g, anchor, pen)
                    anchor.X += .Width
                End With
            End If
            lAtomSymbol.Draw(g, anchor, pen)
            anchor.X += lAtomSymbol.Width
            If atomSuffixComment IsNot Nothing Then
                With atomSuffixComment
                    .Draw(g, anchor, pen)
                    anchor.X += .Width
                End With
            End If

        Else
            ' The anchor is the baseline; moving up by the ascent gives the top-left point that
            ' DrawString expects.
            anchor.Y -= Me.lAscent
            g.DrawString(Me.InputString, GetFont(0, FontContextEnum.Default), pen.Brush, anchor, MathExpression.StringFormat)
        End If
    End Sub

    Friend Function GetFont(ByVal level As Integer, ByVal context As FontContextEnum) As Font Implements IExpression.GetFont
        Dim fontFam As FontFamily
        ' Each nesting level shrinks the size by 30% of the base, down to a 30% floor. With a size
        ' of 12: level 0 gives 12, level 1 gives 8.4, level 2 gives 4.8, and level 3 or deeper
        ' gives 3.6.
        Dim fsz As Single = Me.lFontSize * Math.Max(0.3, 1 - 0.3 * level)
        Dim fontStyle As FontStyle = FontStyle.Regular

        If (context And FontContextEnum.Italic) <> 0 Then fontStyle = FontStyle.Italic

        ' The Default flag picks this expression's font family; without it, the system-wide symbol
        ' family is used.
        If (context And FontContextEnum.Default) <> 0 Then
            fontFam = lFontFamily
        Else
            fontFam = MainClassLibrary.MathExpressions.ExpressionSystem.FontFamilySymbol
        End If

        Return FontManager.GetFont(fontFam, fsz, fontStyle, GraphicsUnit.Pixel, 1, False)
    End Function

    ''' <summary>
    ''' Same sizing and family rules as the other overload, but FontManager also fills fm with
    ''' metrics measured on g.
    ''' </summary>
    Friend Function GetFont(ByVal level As Integer, ByVal context As FontContextEnum, ByVal g As Graphics, ByRef fm As FontManager.FontMetrics) As Font Implements IExpression.GetFont
        Dim fontFam As FontFamily
        Dim fsz As Single = Me.lFontSize * Math.Max(0.3, 1 - 0.3 * level)
        Dim fontStyle As FontStyle = FontStyle.Regular

        If (context And FontContextEnum.Italic) <> 0 Then fontStyle = FontStyle.Italic

        If (context And FontContextEnum.Default) <> 0 Then
            fontFam = lFontFamily
        Else
            fontFam = MainClassLibrary.MathExpressions.ExpressionSystem.FontFamilySymbol
        End If

        Return FontManager.GetFont(fontFam, fsz, fontStyle, GraphicsUnit.Pixel, g, fm, 1, False)
    End Function

    ''' <summary>
    ''' Valid input: width is the sum of the prefix, symbol and suffix widths, while ascent and
    ''' descent are the largest across them. For example, a prefix with 9/3 and a symbol with 10/2
    ''' give ascent 10, descent 3 and height 13. Invalid input is measured as plain text in the
    ''' default font.
    ''' </summary>
    Public Sub Layout(ByVal g As Graphics) Implements IMathExpression.Layout
        If ignoreLayoutRequest Then Exit Sub
        If isLayoutUpdated Then Exit Sub

        Dim ascent As Single
        Dim descent As Single

        If Me.IsValid Then
            ' Reset because the widths are accumulated below.
            Me.Width = 0
            If atomPrefixComment IsNot Nothing Then
                With atomPrefixComment
                    .Measure(g)
                    ascent = Math.Max(ascent, .Ascent)
                    descent = Math.Max(descent, .Descent)
                    Width += .Width
                End With
            End If
            With lAtomSymbol
                .Measure(g)
                ascent = Math.Max(ascent, .Ascent)
                descent = Math.Max(descent, .Descent)
                Width += .Width
            End With
            If atomSuffixComment IsNot Nothing Then
                With atomSuffixComment
                    .Measure(g)
                    ascent = Math.Max(ascent, .Ascent)
                    descent = Math.Max(descent, .Descent)
                    Width += .Width
                End With
            End If
            lAscent = ascent
            Height = ascent + descent
        Else
            Dim fnt = GetFont(0, FontContextEnum.Default)
            lSize = g.MeasureString(Me.InputString, fnt, 0, MathExpression.StringFormat)
            ' Ascent is the baseline offset from the top for the default font, matching the shift
            ' Draw applies.
            lAscent = TextRenderer.GetBaselineOffset(fnt, g, TextRenderer.OffsetReferenceEnum.Top)
        End If

        isLayoutUpdated = True
    End Sub

    Public Sub SetFont(ByVal family As FontFamily, ByVal size As Single) Implements IMathExpression.SetFont
        ' The family is compared by reference, so an equal but distinct FontFamily instance still
        ' resets the font.
        If size = lFontSize AndAlso family Is lFontFamily Then Exit Sub
        lFontFamily = family
        lFontSize = size
        ' Stroke width scales with the font: a size of 15 gives 0.5.
        pen.Width = lFontSize / 30
        ' The layout is invalidated, but unlike the render mode setters no RenderModeChanged event
        ' is raised.
        isLayoutUpdated = False
    End Sub

    Public Property Size As SizeF Implements IMathExpression.Size
        Get
            Return lSize
        End Get
        Friend Set(value As SizeF)
            lSize = value
        End Set
    End Property

    Public Property Width As Single Implements IMathExpression.Width
        Get
            Return lSize.Width
        End Get
        Friend Set(ByVal value As Single)
            lSize.Width = value
        End Set
    End Property

End Class
End Namespace
