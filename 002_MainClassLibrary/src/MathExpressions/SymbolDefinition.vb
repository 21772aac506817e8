' Tracks each named symbol in an expression system: how it gets its value, whether that value is
' current, and which expressions depend on it. Assigning expressions are added, replaced or
' removed through the shared methods. Each change runs UpdateAssignmentProperty, which picks the
' assignment type, rewires event handlers and raises exactly one kind of notification to
' dependents. Evaluate computes and caches the value on demand. The nested SymbolLink mirrors a
' symbol of the global system into a same-named symbol of a non-global system.
' SymbolDefinitionObjectProperty takes its value from a named property of an object held by
' another symbol.
Namespace MathExpressions

    ''' <summary>
    ''' A symbol is evaluable from an assigning expression only when exactly one is registered; zero
    ''' or several leave it unassigned, unless it is a constant, units, a predefined function or an
    ''' object property. Sorting compares symbol text.
    ''' </summary>
    Public Class SymbolDefinition : Implements IDisposable, IComparable(Of SymbolDefinition)

        ''' <summary>
        ''' Set by UpdateAssigningProperty only when the list below holds exactly one entry, and
        ''' Nothing otherwise; it is the only assigner whose events are subscribed.
        ''' </summary>
        Private lAssigningExpression As IAssigningExpression
        ''' <summary>
        ''' All registered assigners, including conflicting ones; a count other than one makes the
        ''' symbol unassigned unless another rule applies.
        ''' </summary>
        Private lAssigningExpressions As New UniqueList(Of IAssigningExpression)

        Protected lAssignmentType As SymbolAssignmentTypeEnum
        ''' <summary>
        ''' Expressions notified of type and evaluation changes; a SymbolLink registers itself here
        ''' on both the global and the dependent symbol.
        ''' </summary>
        Protected lDependentExpressions As New UniqueList(Of IDependentOnSymbol)

        Private lExpressionSystem As IExpressionSystem

        ''' <summary>
        ''' Re-raised from the current math assigner's Parsed event; SymbolLink listens to it on the
        ''' global symbol to copy the new input text.
        ''' </summary>
        Public Event AssigningMathExpressionParsed As EventHandler

        ''' <summary>
        ''' Incremented once per constructed instance, so each definition gets a distinct handle
        ''' that ToString uses to tell same-named symbols apart.
        ''' </summary>
        Private Shared nextHandle As Long
        ''' <summary>
        ''' Set during Evaluate so EvaluationChanged events raised by the assigner while it
        ''' evaluates do not reset lIsEvaluated mid-evaluation.
        ''' </summary>
        Private ignoreAssigningExpressionEvaluationChanged As Boolean
        Protected lIsEvaluated As Boolean
        ''' <summary>
        ''' Non-Nothing only on a symbol of a non-global system that mirrors the global symbol of
        ''' the same name.
        ''' </summary>
        Private lLink As SymbolLink

        ''' <summary>
        ''' Assigned from nextHandle in the constructor.
        ''' </summary>
        Friend handle As Long
        Private lSymbol As String
        Private lValue As New GeneralValue
        ''' <summary>
        ''' Replaced by "OK" after a successful Evaluate, or by a message explaining why evaluation
        ''' failed or why the symbol is not evaluable.
        ''' </summary>
        Private lValidationLog As String = "not evaluated."

        Public ReadOnly Property AssigningExpression() As IAssigningExpression
            Get
                Return lAssigningExpression
            End Get
        End Property

        Public ReadOnly Property AssigningExpressionCount As Integer
            Get
                Return lAssigningExpressions.Count
            End Get
        End Property

        Public ReadOnly Property AssigningExpressions As ReadOnlyList(Of IAssigningExpression)
            Get
                Return lAssigningExpressions.ReadOnlyList
            End Get
        End Property

        Public ReadOnly Property AssignmentType() As SymbolAssignmentTypeEnum
            Get
                Return lAssignmentType
            End Get
        End Property

        Public ReadOnly Property DependentExpressionCount As Integer
            Get
                Return lDependentExpressions.Count
            End Get
        End Property

        Public ReadOnly Property DependentExpressions As ReadOnlyList(Of IDependentOnSymbol)
            Get
                Return lDependentExpressions.ReadOnlyList
            End Get
        End Property

        Public Property ExpressionSystem() As IExpressionSystem
            Get
                Return lExpressionSystem
            End Get
            Set(ByVal value As IExpressionSystem)
                lExpressionSystem = value
            End Set
        End Property
        ''' <summary>
        ''' Default indexer, so a definition can be indexed by an expression to ask whether that
        ''' expression is registered as one of its assigners.
        ''' </summary>
        Default Friend ReadOnly Property HasAssigningExpression(x As IAssigningExpression) As Boolean
            Get
                Return lAssigningExpressions.Contains(x)
            End Get
        End Property

        Public ReadOnly Property IsEvaluated As Boolean
            Get
                Return lIsEvaluated
            End Get
        End Property

        ''' <summary>
        ''' True when nothing assigns the symbol and nothing depends on it; UpdateAssignmentProperty
        ''' and RemoveDependentExpression then report it to the expression system through
        ''' OnFreedForRemoval.
        ''' </summary>
        Friend ReadOnly Property IsFreeForRemoval As Boolean
            Get
                If lAssigningExpressions.Count <> 0 Then Return False
                If lDependentExpressions.Count <> 0 Then Return False
                Return True
            End Get
        End Property

        Friend Property Link As SymbolLink
            Get
                Return lLink
            End Get
            Set(ByVal value As SymbolLink)
                lLink = value
            End Set
        End Property

        Friend ReadOnly Property Value() As GeneralValue
            Get
                Return lValue
            End Get
        End Property
        ''' <summary>
        ''' Hands out a fresh read-only wrapper on each call, so callers outside the library cannot
        ''' change the cached value through this property.
        ''' </summary>
        Public ReadOnly Property ValueReadOnly As GeneralValueReadOnly
            Get
                Return New GeneralValueReadOnly(lValue)
            End Get
        End Property
        Public ReadOnly Property Symbol As String
            Get
                Return lSymbol
            End Get
        End Property

        Public Overridable ReadOnly Property ValidationLog As String
            Get
                Return lValidationLog
            End Get
        End Property

        ''' <summary>
        ''' Registers another assigner; a second distinct assigner makes the symbol unassigned
        ''' ("Multiple assigning expressions.") until one is removed.
        ''' </summary>
        Public Shared Sub AddAssigningExpression(sd As SymbolDefinition, mx As IAssigningExpression)
            If mx.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.ReadOnly Then
                Throw New Exception("ExpressionSystemMemberType = ReadOnly")
            End If
            ' An object-property symbol gets its value only from the object it references, so no
            ' assigner may be added to it.
            If sd.lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty Then Throw New Exception("Cannot add assigning expression to object property symbol")
            sd.lAssigningExpressions.Add(mx)
            UpdateAssignmentProperty(sd)
        End Sub

        ''' <summary>
        ''' Only persistent members may depend on a symbol. A new dependent may also trigger a link
        ''' to the global symbol of the same name.
        ''' </summary>
        Friend Shared Sub AddDependentExpression(sd As SymbolDefinition, dp As IDependentOnSymbol)
            If dp.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then Throw New Exception("Not allowed.")
            ' The current assigner never becomes its own symbol's dependent, which would loop its
            ' notifications back to it.
            If sd.lAssigningExpression Is dp Then Exit Sub

            ' When Add reports False the dependent counts as already registered, and no further
            ' link attempt is made.
            If sd.lDependentExpressions.Add(dp) = False Then Exit Sub

            'try create link 
            SymbolDefinition.SymbolLink.TryCreateLink(sd)
        End Sub

        ''' <summary>
        ''' Handles EvaluationChanged from the current assigner; every branch ends by forwarding the
        ''' change to dependents, except the one that re-classifies the symbol.
        ''' </summary>
        Protected Sub AssigningExpression_EvaluationChanged(sender As Object, e As EventArgs)
            If Me.ignoreAssigningExpressionEvaluationChanged Then Exit Sub
            If lAssigningExpression Is Nothing Then
                'system tries to kill the symbol
                lIsEvaluated = False
                OnEvaluationChanged(e)
            Else
                Select Case lAssigningExpression.ExpressionType
                    Case ExpressionTypeEnum.MathExpression
                        Dim mx As MathExpression = lAssigningExpression
                        ' VB compares left to right, so this tests whether "type is
                        ' FunctionalExpression" disagrees with "descriptor has the Function flag",
                        ' i.e. the expression switched between function and plain form and the
                        ' type must be recomputed.
                        If lAssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression <> ((mx.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) > 0) Then
                            'the expression conversion occured ... $func switch
                            UpdateAssignmentProperty(Me)
                        Else
                            ' A function keeps the expression's own parse state. A plain math
                            ' expression only marks the cached value stale so the next Evaluate
                            ' recomputes it.
                            If (mx.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) Then
                                ' pureFunction, if parsed, evaluated is true false othe                            
                                lIsEvaluated = mx.IsEvaluated
                                OnEvaluationChanged(New EventArgs)
                            Else
                                lIsEvaluated = False
                                OnEvaluationChanged(New EventArgs)
                            End If
                        End If
                    ' A table's evaluated state is taken directly from the table.
                    Case ExpressionTypeEnum.Table
                        Dim tb As Table = lAssigningExpression
                        lIsEvaluated = tb.IsEvaluated
                        OnEvaluationChanged(e)
                    ' An object reference needs no computation, so it is always treated as
                    ' evaluated.
                    Case ExpressionTypeEnum.ObjRefExpression
                        lIsEvaluated = True ' asi
                        OnEvaluationChanged(e)
                    Case Else
                        lIsEvaluated = False
                        OnEvaluationChanged(e)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Re-raises the math assigner's Parsed event under this symbol as sender, so listeners
        ''' need not track assigner replacements.
        ''' </summary>
        Private Sub AssigningMathExpression_Parsed(sender As Object, e As EventArgs)
            RaiseEvent AssigningMathExpressionParsed(Me, e)
        End Sub

        ''' <summary>
        ''' Drops every assigner and clears the value; with the type reset to None first,
        ''' UpdateAssignmentProperty ends in one of the unassigned, units or function branches.
        ''' </summary>
        Friend Shared Sub ClearAssigment(sd As SymbolDefinition)
            sd.lAssigningExpressions.Clear()
            sd.lAssignmentType = SymbolAssignmentTypeEnum.None
            GeneralValue.Clear(sd.lValue)
            UpdateAssignmentProperty(sd)
        End Sub

        ''' <summary>
        ''' Orders definitions by symbol text only; two same-named definitions from different
        ''' systems compare equal.
        ''' </summary>
        Public Function CompareTo(other As SymbolDefinition) As Integer _
        Implements IComparable(Of SymbolDefinition).CompareTo
            Return lSymbol.CompareTo(other.lSymbol)
        End Function

        ''' <summary>
        ''' Returns at once when the cached value is current. Otherwise it computes by assignment
        ''' type and stores the value and a log line. Only on success does it notify dependents; a
        ''' failure leaves lIsEvaluated False and returns False.
        ''' </summary>
        Public Overridable Function Evaluate() As Boolean
            If Me.IsEvaluated Then Return True

            ' Tables are handled before event suppression starts, so EvaluationChanged raised by
            ' tb.Evaluate still reaches the handler.
            If Me.lAssignmentType = SymbolAssignmentTypeEnum.Table Then
                Dim tb As Table = Me.lAssigningExpression
                If tb.Evaluate Then
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                    Return True
                Else
                    Me.lIsEvaluated = False
                    Me.lValidationLog = tb.ValidationLog
                    Return False
                End If
            End If


            ' The previous flag is saved so a nested Evaluate reached through the assigner does
            ' not clear the suppression its caller set up.
            Dim oldIgnored As Boolean = Me.ignoreAssigningExpressionEvaluationChanged
            If Not oldIgnored Then
                Me.ignoreAssigningExpressionEvaluationChanged = True
            End If
            Select Case Me.lAssignmentType
                Case SymbolAssignmentTypeEnum.Constant
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                ' The value is copied from the constant assignment on every evaluation, and not
                ' when the assigner is attached.
                Case SymbolAssignmentTypeEnum.IConstant
                    Dim ax As IConstantAssignment = Me.lAssigningExpression
                    GeneralValue.Assign(ax.Value, lValue)
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                Case SymbolAssignmentTypeEnum.MathExpression
                    Dim mx As MathExpression = Me.lAssigningExpression
                    ' The math expression is still in its own evaluation, so this symbol was
                    ' reached again through its own formula: a circular reference.
                    If mx.IsEvaluating Then
                        Me.lValidationLog = "Symbol '" & Me.lSymbol & "' could not be evaluated. Assigning expression has circular references."
                        GoTo EndOfEvaluating
                    End If

                    If Not mx.Evaluate() Then
                        Me.lValidationLog = "Symbol '" & Me.lSymbol & "', assigning expression could not be evaluated. " & mx.ValidationLog
                        GoTo EndOfEvaluating
                    End If
                    GeneralValue.Assign(mx.Value, lValue)
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                ' The property is read through the referencing symbol's ObjRefExpression; that
                ' symbol must currently be assigned an object reference.
                Case SymbolAssignmentTypeEnum.ObjectProperty
                    Dim fx As SymbolDefinitionObjectProperty = Me
                    If fx.ObjRefSymbolDefinition.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
                        Me.lValidationLog = "Symbol '" & Me.lSymbol & "', object reference not defined for symbol '" & fx.ObjRefSymbolDefinition.Symbol & "'."
                        GoTo EndOfEvaluating
                    End If
                    Dim objRef As ObjRefExpression = fx.ObjRefSymbolDefinition.AssigningExpression
                    ' Evaluate fills lValue and, on failure, lValidationLog as out parameters, so
                    ' the failure log comes from the object reference.
                    If Not objRef.Evaluate(fx.PropertyName, lValue, lValidationLog) Then GoTo EndOfEvaluating
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                Case SymbolAssignmentTypeEnum.ObjectReference
                    Me.lIsEvaluated = True
                    Me.lValidationLog = "OK"
                Case SymbolAssignmentTypeEnum.NotEvaluable
                    Me.lValidationLog = "Symbol '" & Me.lSymbol & "', assigning expression is not evaluable: " & Me.lValidationLog
                    GoTo EndOfEvaluating
                Case SymbolAssignmentTypeEnum.FunctionalExpression
                    Me.lValidationLog = "Symbol '" & Me.lSymbol & "', assigning expression is a user-defined function."
                    GoTo EndOfEvaluating
                ' Gives a more specific message than UpdateAssignmentProperty did, based on
                ' whether there are no assigners or several.
                Case SymbolAssignmentTypeEnum.None
                    If Me.lAssigningExpressions.Count = 0 Then
                        Me.lValidationLog = "Symbol '" & Me.lSymbol & "' is not a constant and has no assigning expression."
                        GoTo EndOfEvaluating
                    End If
                    If Me.lAssigningExpressions.Count > 1 Then
                        Me.lValidationLog = "Symbol '" & Me.lSymbol & "' has multiple assigning expressions."
                        GoTo EndOfEvaluating
                    End If
                    Me.lValidationLog = "Symbol '" & Me.lSymbol & "' is not a constant and its assigning expression could not be evaluated."
                    GoTo EndOfEvaluating
            End Select
            ' The success path restores suppression before notifying, so dependents see a settled
            ' state.
            If Not oldIgnored Then
                Me.ignoreAssigningExpressionEvaluationChanged = False
            End If
            OnEvaluationChanged(New EventArgs)
            Return True
' The failure path restores suppression and returns without raising OnEvaluationChanged, since
' lIsEvaluated did not change.
EndOfEvaluating:
            If Not oldIgnored Then
                Me.ignoreAssigningExpressionEvaluationChanged = False
            End If
            Return False
        End Function

        ''' <summary>
        ''' Marks the cached value stale and notifies dependents. NotEvaluable and
        ''' FunctionalExpression symbols are left out, so units, predefined functions and user
        ''' functions stay evaluated.
        ''' </summary>
        Friend Shared Sub InvalidateEvaluation(sd As SymbolDefinition)
            If Not sd.lIsEvaluated Then Exit Sub


            Select Case sd.lAssignmentType
                Case SymbolAssignmentTypeEnum.None, SymbolAssignmentTypeEnum.Constant, SymbolAssignmentTypeEnum.IConstant, SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.ObjectReference, SymbolAssignmentTypeEnum.ObjectProperty, SymbolAssignmentTypeEnum.Table
                    sd.lIsEvaluated = False
                    sd.OnEvaluationChanged(New EventArgs)
            End Select
        End Sub

        ''' <summary>
        ''' Units and predefined function names start as NotEvaluable but evaluated, so expressions
        ''' using them are not blocked; any other name starts unassigned with "not evaluated.".
        ''' </summary>
        Friend Sub New(symbol As String)
            lSymbol = symbol
            ' A name that is both units and a function gets the combined log text.
            If Units.GetUnits(symbol) IsNot Nothing Then
                If FunctionManager.IsSymbolFunction(symbol) Then
                    lValidationLog = "Units or Predefined Function"
                Else
                    lValidationLog = "Units"
                End If
                lAssignmentType = SymbolAssignmentTypeEnum.NotEvaluable
                lIsEvaluated = True
            ElseIf FunctionManager.IsSymbolFunction(symbol) Then
                lAssignmentType = SymbolAssignmentTypeEnum.NotEvaluable
                lValidationLog = "Predefined Function"
                lIsEvaluated = True
            End If
            ' Takes the next handle value, e.g. the 43rd definition created gets 42, shown as
            ' "name (00042)".
            Me.handle = nextHandle
            nextHandle += 1
        End Sub

        ''' <summary>
        ''' Dependents are told first, then the expression system; a link may then be created, since
        ''' a type change can leave the symbol with no assigners.
        ''' </summary>
        Protected Overridable Sub OnAssignmentTypeChanged()
            ' Iterates a copy and rechecks membership, because a notified dependent (for example a
            ' SymbolLink that kills itself) may remove itself or others during the loop.
            For Each x As IDependentOnSymbol In lDependentExpressions.ToArray
                If Me.lDependentExpressions.Contains(x) Then
                    x.NotifySymbolAssignmentTypeChanged(Me)
                End If
            Next
            If Me.lExpressionSystem IsNot Nothing Then
                Me.lExpressionSystem.NotifySymbolAssignmentTypeChanged(Me)

                'try create link 
                SymbolDefinition.SymbolLink.TryCreateLink(Me)
            End If
        End Sub
        ''' <summary>
        ''' Iterates a snapshot because a dependent's reaction can change the dependent list.
        ''' </summary>
        Protected Overridable Sub OnEvaluationChanged(e As EventArgs)
            For Each x As IDependentOnSymbol In Me.lDependentExpressions.ToArray
                x.NotifySymbolEvaluationChanged(Me, e)
            Next
        End Sub

        ''' <summary>
        ''' Lets the owning expression system drop this definition once nothing uses it.
        ''' </summary>
        Protected Overridable Sub OnFreedForRemoval(e As EventArgs)
            If Me.lExpressionSystem IsNot Nothing Then
                Me.lExpressionSystem.NotifySymbolFreed(Me)
            End If
        End Sub

        ''' <summary>
        ''' Unregisters an assigner and re-classifies the symbol; removing one of two assigners
        ''' makes the remaining one active.
        ''' </summary>
        Public Shared Sub RemoveAssigningExpression(sd As SymbolDefinition, mx As IAssigningExpression)
            sd.lAssigningExpressions.Remove(mx)
            UpdateAssignmentProperty(sd)
        End Sub

        ''' <summary>
        ''' When a link exists and exactly one dependent remains after removal, that remaining
        ''' dependent is taken to be the link itself, so the link is killed instead of being kept.
        ''' </summary>
        Friend Shared Sub RemoveDependentExpression(sd As SymbolDefinition, mx As IDependentOnSymbol)
            sd.lDependentExpressions.Remove(mx)

            ' Kill clears Link before removing itself from this symbol again, so the nested call
            ' falls to the free-for-removal test and does not recurse.
            If sd.lLink IsNot Nothing AndAlso sd.lDependentExpressions.Count = 1 Then
                SymbolDefinition.SymbolLink.Kill(sd.lLink)
            ElseIf sd.IsFreeForRemoval Then
                sd.OnFreedForRemoval(New EventArgs)
            End If
        End Sub

        ''' <summary>
        ''' Swaps an assigner in place, applying the same checks as AddAssigningExpression.
        ''' </summary>
        Friend Sub ReplaceAssigningExpression(oldAssigningExpression As IAssigningExpression, newAssigningExpression As IAssigningExpression)
            If newAssigningExpression.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.ReadOnly Then
                Throw New Exception("ExpressionSystemMemberType = ReadOnly")
            End If
            If Me.lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty Then Throw New Exception("Cannot add assigning expression to object property symbol")
            Me.lAssigningExpressions.Replace(oldAssigningExpression, newAssigningExpression)
            UpdateAssignmentProperty(Me)
            ' Always raises Parsed after the swap, so a linked dependent re-copies the input text
            ' even when the new assigner is not a math expression.
            RaiseEvent AssigningMathExpressionParsed(Me, New EventArgs)

        End Sub

        ''' <summary>
        ''' Makes the symbol a constant: all assigners are dropped, and the value is copied before
        ''' re-classification so dependents notified there see it.
        ''' </summary>
        Public Shared Sub SetConstant(sd As SymbolDefinition, value As GeneralValue)

            sd.lAssigningExpressions.Clear()
            GeneralValue.Assign(value, sd.lValue)

            sd.lAssignmentType = SymbolAssignmentTypeEnum.Constant
            UpdateAssignmentProperty(sd)

        End Sub

        ''' <summary>
        ''' Same as the other SetConstant, but builds the value from a number and units.
        ''' </summary>
        Public Shared Sub SetConstant(sd As SymbolDefinition, number As Double, units As Units)

            sd.lAssigningExpressions.Clear()
            GeneralValue.SetNumberAndUnits(sd.lValue, number, units)

            sd.lAssignmentType = SymbolAssignmentTypeEnum.Constant
            UpdateAssignmentProperty(sd)


        End Sub

        ''' <summary>
        ''' Marks the symbol as a constant with a cleared value. A non-empty log replaces the one
        ''' UpdateAssignmentProperty reset, so the error text survives.
        ''' </summary>
        Friend Shared Sub SetConstantError(sd As SymbolDefinition, validationLog As String)

            sd.lAssigningExpressions.Clear()
            GeneralValue.Clear(sd.Value)

            sd.lAssignmentType = SymbolAssignmentTypeEnum.Constant
            UpdateAssignmentProperty(sd)
            ' An empty log keeps the empty text set by UpdateAssignmentProperty.
            If validationLog <> "" Then
                sd.lValidationLog = validationLog
            End If
        End Sub
        Public Overrides Function ToString() As String
            ' The handle is zero-padded to five digits, e.g. handle 7 gives "x (00007)".
            Return lSymbol & " (" & handle.ToString.PadLeft(5, "0"c) & ")"
        End Function

        ''' <summary>
        ''' Re-derives the assignment type and evaluated state from the assigners. It detaches and
        ''' reattaches handlers and raises a single notification: freed, else type changed, else
        ''' evaluation changed.
        ''' </summary>
        Friend Shared Sub UpdateAssignmentProperty(sd As SymbolDefinition)

            Dim oldEvaluate As Boolean = sd.IsEvaluated
            Dim oldAssignmentType As SymbolAssignmentTypeEnum = sd.lAssignmentType
            ' Handlers of the previous assigner are removed first, so a replaced or removed
            ' expression no longer drives this symbol.
            If sd.lAssigningExpression IsNot Nothing Then
                If sd.lAssigningExpression.ExpressionType = ExpressionTypeEnum.MathExpression Then
                    RemoveHandler CType(sd.lAssigningExpression, MathExpression).Parsed, AddressOf sd.AssigningMathExpression_Parsed
                End If
                RemoveHandler sd.lAssigningExpression.EvaluationChanged, AddressOf sd.AssigningExpression_EvaluationChanged
            End If

            Dim assigningCount As Integer = sd.lAssigningExpressions.Count
            sd.lValidationLog = ""

            ' The single assigner decides the type; any other expression type throws.
            If assigningCount = 1 Then
                sd.lAssigningExpression = sd.lAssigningExpressions.Item(0)

                Select Case sd.lAssigningExpression.ExpressionType
                    Case ExpressionTypeEnum.MathExpression

                        Dim mx As MathExpression = sd.lAssigningExpression
                        ' Any set Function flag makes the symbol a user function. It counts as
                        ' evaluated so InvalidateEvaluation and dependents do not wait on a value.
                        If (mx.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) Then
                            sd.lAssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression
                            sd.lIsEvaluated = True
                        Else

                            sd.lAssignmentType = SymbolAssignmentTypeEnum.MathExpression
                            If mx.IsEvaluated Then
                                GeneralValue.Assign(mx.Value, sd.lValue)
                            End If
                            sd.lIsEvaluated = mx.IsEvaluated
                        End If
                        AddHandler mx.Parsed, AddressOf sd.AssigningMathExpression_Parsed
                    Case ExpressionTypeEnum.ObjRefExpression
                        sd.lAssignmentType = SymbolAssignmentTypeEnum.ObjectReference
                        sd.lIsEvaluated = True
                    ' A constant assignment is copied into the value only in Evaluate, so it
                    ' starts stale here.
                    Case ExpressionTypeEnum.ConstantAssignment
                        sd.lAssignmentType = SymbolAssignmentTypeEnum.IConstant
                        sd.lIsEvaluated = False ' huh, ked si toho nie je isti..
                    ' The table's own evaluated state is taken, and the symbol's scalar value is
                    ' cleared.
                    Case ExpressionTypeEnum.Table
                        sd.lAssignmentType = SymbolAssignmentTypeEnum.Table
                        Dim tb As Table = sd.lAssigningExpression
                        GeneralValue.Clear(sd.lValue)
                        sd.lIsEvaluated = tb.IsEvaluated
                    Case Else
                        Throw New Exception
                End Select
                AddHandler sd.lAssigningExpression.EvaluationChanged, AddressOf sd.AssigningExpression_EvaluationChanged

            Else
                ' A constant stays a constant when no assigner is left.
                If sd.lAssignmentType = SymbolAssignmentTypeEnum.Constant Then
                    'zostaneme constant nech bezi cokolvek
                    sd.lAssigningExpression = Nothing
                    sd.lIsEvaluated = True
                    ' Forces the evaluation-changed notification below when the type did not
                    ' change, so dependents pick up the new constant value even if it was already
                    ' evaluated.
                    oldEvaluate = False
                ElseIf sd.GetType Is GetType(SymbolDefinitionObjectProperty) Then
                    sd.lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty
                    sd.lAssigningExpression = Nothing
                    sd.lIsEvaluated = False
                ElseIf MainClassLibrary.Units.GetUnits(sd.lSymbol) IsNot Nothing Then
                    If FunctionManager.IsSymbolFunction(sd.lSymbol) Then
                        sd.lValidationLog = "Units or Predefined Function"
                    Else
                        sd.lValidationLog = "Units"
                    End If
                    sd.lAssignmentType = SymbolAssignmentTypeEnum.NotEvaluable
                    sd.lAssigningExpression = Nothing
                    sd.lIsEvaluated = True
                ElseIf FunctionManager.IsSymbolFunction(sd.lSymbol) Then
                    sd.lAssignmentType = SymbolAssignmentTypeEnum.NotEvaluable
                    sd.lAssigningExpression = Nothing
                    sd.lValidationLog = "Predefined Function"
                    sd.lIsEvaluated = True
                Else
                    sd.lAssignmentType = SymbolAssignmentTypeEnum.None
                    sd.lAssigningExpression = Nothing
                    If sd.lAssigningExpressions.Count = 0 Then
                        sd.lValidationLog = "No assigning expression."
                    Else
                        sd.lValidationLog = "Multiple assigning expressions."
                    End If
                    sd.lIsEvaluated = False
                End If
            End If



            ' A freed symbol is reported to its system without other notifications, because
            ' nothing depends on it.
            If sd.IsFreeForRemoval Then
                sd.OnFreedForRemoval(New EventArgs)
            ElseIf oldAssignmentType <> sd.lAssignmentType Then
                sd.OnAssignmentTypeChanged()
            ElseIf oldEvaluate <> sd.lIsEvaluated OrElse sd.lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty Then
                sd.OnEvaluationChanged(New EventArgs)
            End If
        End Sub
#Region "IDisposable Support"
        Protected disposedValue As Boolean ' Detect redundant calls

        ''' <summary>
        ''' Only drops the expression system reference; assigners and dependents stay registered.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Me.lExpressionSystem = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


        ''' <summary>
        ''' Dependent of both the global symbol and a same-named local symbol, keeping the local one
        ''' in step with the global one. Math expressions are copied as text into a new persistent
        ''' expression. Object references and tables are shared as the same expression object.
        ''' Evaluable constants are copied by value.
        ''' </summary>
        Public Class SymbolLink : Implements IDependentOnSymbol


            ''' <summary>
            ''' What the link put into the dependent symbol, so ClearLinkSymbol can remove exactly
            ''' that.
            ''' </summary>
            Private addedAssigningExpression As IAssigningExpression
            Private lDependentSymbol As SymbolDefinition
            Private lDependentSystem As ExpressionSystem
            ''' <summary>
            ''' Raised while the link itself changes the dependent symbol, so the resulting
            ''' type-change notification is not taken as a local redefinition that should kill the
            ''' link.
            ''' </summary>
            Private ignoreAssignmentChange As Boolean
            ''' <summary>
            ''' True while subscribed to the global symbol's Parsed event, so the handler is removed
            ''' exactly once.
            ''' </summary>
            Private isWatchingParse As Boolean
            Private lSymbolGlobal As SymbolDefinition

            Public ReadOnly Property DependentSymbol() As SymbolDefinition
                Get
                    Return lDependentSymbol
                End Get
            End Property
            Public ReadOnly Property DependentSystem() As ExpressionSystem
                Get
                    Return lDependentSystem
                End Get
            End Property



            Public ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IExpressionSystemMember.ExpressionSystemMemberType
                Get
                    Return ExpressionSystemMemberTypeEnum.Persistent
                End Get
            End Property

            Public ReadOnly Property SymbolGlobal() As SymbolDefinition
                Get
                    Return lSymbolGlobal
                End Get
            End Property
            ''' <summary>
            ''' Undoes what SetLinkSymbol put into the dependent. A copied math expression is
            ''' detached from its system, while a shared expression is unregistered as the
            ''' dependent's assigner.
            ''' </summary>
            Private Shared Sub ClearLinkSymbol(lnk As SymbolLink)

                If lnk.addedAssigningExpression IsNot Nothing Then
                    Dim globSy As SymbolDefinition = lnk.lSymbolGlobal
                    Dim depSy As SymbolDefinition = lnk.lDependentSymbol
                    If lnk.isWatchingParse Then
                        lnk.isWatchingParse = False
                        RemoveHandler lnk.lSymbolGlobal.AssigningMathExpressionParsed, AddressOf lnk.symbolGlobal_AssigningMathExpressionParsed
                    End If

                    ' The copied math expression belongs to the link, so it is taken out of the
                    ' expression system rather than only unregistered.
                    If lnk.addedAssigningExpression.ExpressionType = ExpressionTypeEnum.MathExpression Then
                        Dim addedMx As MathExpression = lnk.addedAssigningExpression
                        addedMx.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    Else
                        SymbolDefinition.RemoveAssigningExpression(depSy, lnk.addedAssigningExpression)
                    End If

                    lnk.addedAssigningExpression = Nothing
                End If

            End Sub
            ''' <summary>
            ''' Ends the link. Link is cleared first, so the removals below take their non-link
            ''' path, and the link's contribution to the dependent is removed last.
            ''' </summary>
            Friend Shared Sub Kill(lnk As SymbolLink)
                Dim globSy As SymbolDefinition = lnk.lSymbolGlobal
                Dim depSy As SymbolDefinition = lnk.lDependentSymbol

                ' With Link gone, RemoveDependentExpression on the dependent does not try to kill
                ' this link again.
                depSy.Link = Nothing

                SymbolDefinition.RemoveDependentExpression(globSy, lnk)

                SymbolDefinition.RemoveDependentExpression(depSy, lnk)


                ClearLinkSymbol(lnk)

            End Sub

            Private Sub New()
            End Sub

            ''' <summary>
            ''' A type change on the global side rebuilds the mirrored assignment. A type change on
            ''' the dependent side means it was redefined locally, so the link is dropped unless the
            ''' link caused the change itself.
            ''' </summary>
            Public Sub NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
                If sd Is Me.lSymbolGlobal Then
                    ' A differing type means the old copy no longer fits; when the types match,
                    ' SetLinkSymbol runs without clearing first.
                    If Me.lDependentSymbol.AssignmentType <> lSymbolGlobal.AssignmentType Then
                        'dependent symbol could make transition from math expression to object ref, which raises event to depenendt, Cons->NONE
                        'depsymbol would want to remove the link as well, so stop ...
                        ClearLinkSymbol(Me)
                    End If
                    SymbolLink.SetLinkSymbol(Me)
                ElseIf Me.ignoreAssignmentChange = False Then
                    Kill(Me)
                End If
            End Sub

            ''' <summary>
            ''' Reacts only to the global symbol: math text is re-copied, evaluable constants are
            ''' re-evaluated and copied as values, and shared object references and tables need
            ''' nothing.
            ''' </summary>
            Public Sub NotifySymbolEvaluationChanged(sd As SymbolDefinition, e As EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged
                If sd Is Me.lSymbolGlobal Then
                    ' SetConstant and the InputString assignment below raise a type change on the
                    ' dependent, and this flag keeps that from killing the link.
                    Me.ignoreAssignmentChange = True

                    Dim dpSd As SymbolDefinition = Me.lDependentSymbol
                    Dim globSd As SymbolDefinition = Me.lSymbolGlobal

                    Select Case globSd.AssignmentType
                        Case SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.FunctionalExpression
                            Dim globMx As MathExpression = lSymbolGlobal.AssigningExpression
                            Dim depMx As MathExpression = lDependentSymbol.AssigningExpression
                            depMx.InputString = globMx.InputString

                        Case SymbolAssignmentTypeEnum.ObjectReference

                        Case SymbolAssignmentTypeEnum.Table

                        Case SymbolAssignmentTypeEnum.None

                        Case SymbolAssignmentTypeEnum.NotEvaluable

                        ' Covers constants, constant assignments and object properties: the global
                        ' value is computed and copied. On failure the dependent keeps its
                        ' previous value.
                        Case Else
                            'Case AssignmentType.Constants...etc
                            If globSd.Evaluate Then
                                SymbolDefinition.SetConstant(dpSd, globSd.Value)
                            End If

                    End Select
                    Me.ignoreAssignmentChange = False
                End If
            End Sub
            ''' <summary>
            ''' Copies the global symbol's current definition into the dependent symbol by its type,
            ''' then evaluates the dependent system when it evaluates automatically.
            ''' </summary>
            Private Shared Sub SetLinkSymbol(lnk As SymbolLink)

                Dim globSd As SymbolDefinition = lnk.lSymbolGlobal
                Dim depSd As SymbolDefinition = lnk.lDependentSymbol
                lnk.ignoreAssignmentChange = True


                Select Case globSd.AssignmentType

                    ' A new persistent math expression in the dependent system gets the same input
                    ' text, and later re-parses of the global expression are followed through its
                    ' Parsed event.
                    Case SymbolAssignmentTypeEnum.FunctionalExpression, SymbolAssignmentTypeEnum.MathExpression
                        Dim globMx As MathExpression = globSd.AssigningExpression
                        Dim depMx As New MathExpression
                        depMx.SetExpressionSystem(lnk.lDependentSystem, ExpressionSystemMemberTypeEnum.Persistent)
                        depMx.InputString = globMx.InputString
                        SymbolDefinition.AddAssigningExpression(depSd, depMx)
                        lnk.addedAssigningExpression = depMx
                        lnk.isWatchingParse = True
                        AddHandler lnk.lSymbolGlobal.AssigningMathExpressionParsed, AddressOf lnk.symbolGlobal_AssigningMathExpressionParsed

                    ' The same expression object is registered on both symbols, so it is shared
                    ' rather than copied.
                    Case SymbolAssignmentTypeEnum.ObjectReference, SymbolAssignmentTypeEnum.Table


                        SymbolDefinition.AddAssigningExpression(depSd, globSd.AssigningExpression)
                        lnk.addedAssigningExpression = globSd.AssigningExpression
                    ' An unassigned global symbol leaves the dependent unassigned too.
                    Case SymbolAssignmentTypeEnum.None
                        SymbolDefinition.ClearAssigment(lnk.lDependentSymbol)
                    Case SymbolAssignmentTypeEnum.NotEvaluable

                    Case Else
                        'Case AssignmentType.Constants...etc
                        If globSd.Evaluate Then
                            SymbolDefinition.SetConstant(depSd, globSd.Value)
                        Else
                            SymbolDefinition.ClearAssigment(lnk.lDependentSymbol)
                        End If
                End Select
                lnk.ignoreAssignmentChange = False
                ' Runs after the flag is cleared, so notifications raised during evaluation are
                ' handled normally.
                If lnk.lDependentSystem.AutoEvaluate Then lnk.lDependentSystem.Evaluate()
            End Sub
            ''' <summary>
            ''' Keeps the dependent's copied math expression in step when the global expression is
            ''' re-parsed.
            ''' </summary>
            Private Sub symbolGlobal_AssigningMathExpressionParsed(sender As Object, e As EventArgs)
                Dim globMx As MathExpression = lSymbolGlobal.AssigningExpression
                Dim depMx As MathExpression = lDependentSymbol.AssigningExpression
                depMx.InputString = globMx.InputString
            End Sub

            Public Overrides Function ToString() As String
                Return "lnk(" & lSymbolGlobal.ToString & "->" & lDependentSymbol.ToString & ")"
            End Function
            ''' <summary>
            ''' Links a local symbol only when it is not an object property, has no link and no
            ''' assigners, and belongs to a non-global system; the global symbol of the same name is
            ''' then looked up and mirrored.
            ''' </summary>
            Shared Sub TryCreateLink(sd As SymbolDefinition)
                If sd.lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty Then Exit Sub
                If sd.lLink IsNot Nothing Then Exit Sub
                If sd.AssigningExpressionCount > 0 Then Exit Sub
                ' symbolDefinirion != globSymbol (global symbol cannot 'create' link) - being defined in parent is enough
                If sd.ExpressionSystem Is Nothing Then Exit Sub
                If sd.ExpressionSystem.IsGlobal Then Exit Sub
                Dim globSd As SymbolDefinition
                Dim newLink As SymbolLink
                ' The lookup is by symbol text in the parent global system.
                globSd = sd.ExpressionSystem.GlobalExpressionSystem.GetSymbolDefinition(sd.Symbol)

                'dependent symbol definition = sd
                'dependent expression system = sd.expressionSystem

                newLink = New SymbolLink
                sd.Link = newLink
                newLink.lSymbolGlobal = globSd
                newLink.lDependentSystem = sd.ExpressionSystem
                newLink.lDependentSymbol = sd


                ' The definition is copied before the link registers as a dependent, so the type
                ' changes raised while copying do not reach the link.
                SymbolLink.SetLinkSymbol(newLink)

                ' Registering on the dependent symbol re-enters TryCreateLink, which returns at
                ' once because Link is already set.
                SymbolDefinition.AddDependentExpression(globSd, newLink)
                SymbolDefinition.AddDependentExpression(sd, newLink)

            End Sub

        End Class
    End Class

    ''' <summary>
    ''' Takes its value from a named property of the object held by another symbol. It registers as
    ''' that symbol's dependent and re-derives its own state whenever that symbol changes.
    ''' </summary>
    Friend Class SymbolDefinitionObjectProperty : Inherits SymbolDefinition : Implements IDependentOnSymbol

        Private lObjRefSymbolDefinition As SymbolDefinition
        Private lPropertyName As String
        Public ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IExpressionSystemMember.ExpressionSystemMemberType
            Get
                Return ExpressionSystemMemberTypeEnum.Persistent
            End Get
        End Property

        Friend ReadOnly Property ObjRefSymbolDefinition() As SymbolDefinition
            Get
                Return lObjRefSymbolDefinition
            End Get
        End Property
        Friend ReadOnly Property PropertyName As String
            Get
                Return lPropertyName
            End Get
        End Property

        ''' <summary>
        ''' The referencing symbol is the only symbol this one uses.
        ''' </summary>
        Public ReadOnly Property SymbolsInvoked As IEnumerable(Of SymbolDefinition)
            Get
                Return New SymbolDefinition() {lObjRefSymbolDefinition}

            End Get
        End Property

        ''' <summary>
        ''' Unregisters from the referencing symbol so it no longer receives its notifications.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    SymbolDefinition.RemoveDependentExpression(lObjRefSymbolDefinition, Me)
                End If
            End If
            Me.disposedValue = True
        End Sub
        ''' <summary>
        ''' The type is set after the base constructor so it overrides any NotEvaluable type the
        ''' base gave to a units or function name.
        ''' </summary>
        Friend Sub New(symbol As String, objectReference As SymbolDefinition, propertyName As String)
            MyBase.New(symbol)
            lAssignmentType = SymbolAssignmentTypeEnum.ObjectProperty
            lObjRefSymbolDefinition = objectReference
            lPropertyName = propertyName
            SymbolDefinition.AddDependentExpression(lObjRefSymbolDefinition, Me)
        End Sub

        ''' <summary>
        ''' Any change to the referencing symbol re-runs the update; with no assigners this keeps
        ''' the ObjectProperty type, marks the value stale and notifies dependents.
        ''' </summary>
        Public Sub NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
            SymbolDefinition.UpdateAssignmentProperty(Me)
        End Sub

        Public Sub NotifySymbolEvaluationChanged(sd As SymbolDefinition, e As EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged
            SymbolDefinition.UpdateAssignmentProperty(Me)
        End Sub
    End Class
End Namespace
