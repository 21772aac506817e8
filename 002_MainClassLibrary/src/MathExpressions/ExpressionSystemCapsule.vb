Namespace MathExpressions
Public Class ExpressionSystemCapsule
    Implements IDependentOnSymbol, IExpressionSystem

    'USE: 
    '   to manage the expressions it hosts:
    '     . create a local symbol only if it DOES NOT exist in the external expression
    '     . keep the type and the value in sync with that of the symbol in the external expression 

    '*** constituent variables and properties section

    Private Shared nextHandle As Long = 1

    ''' <summary>
    ''' we are using a UniqueList(Of T) because expressions are added to this list
    ''' by the expression itself (for now). And the UniqueList(Of T) class makes sure
    ''' that no more than one instance of a symbol is in the list.
    ''' </summary>
    ''' <remarks></remarks>
    Private expressions As New UniqueList(Of IExpression)

    ''' <summary>
    ''' the external expression system this xsc is designed to host.
    ''' </summary>
    ''' <remarks></remarks>
    Private lExpressionSystem As IExpressionSystem

    ''' <summary>
    ''' each xs has a unique handle to easy debugging and internal management
    ''' </summary>
    ''' <remarks></remarks>
    Private lHandle As Long

    ''' <summary>
    ''' ignore symbol changes: the capsule is already taking care of its own symbols
    ''' </summary>
    ''' <remarks></remarks>
    Private ignoreSymbolChanged As Boolean

    ''' <summary>
    ''' This is True exactly while ExpressionSystem_Evaluated is attached to the global system's
    ''' Evaluated event. Every path that detaches the handler also clears the flag, and the cast in
    ''' those paths relies on QueueInvalidated having accepted only an ExpressionSystem.
    ''' </summary>
    Private lIsInvalidatedQueued As Boolean

    ''' <summary>
    ''' indicates the parent of this capsule, practically the host the capsule is acting on behalf of 
    ''' </summary>
    ''' <remarks></remarks>
    Private lParent As Object

    ''' <summary>
    ''' list of global symbols and assigning expressions hosted in this xsc
    ''' </summary>
    ''' <remarks></remarks>
    Private symbolsGlobal As New Dictionary(Of String, SymbolDefinition)

    ''' <summary>
    ''' holds all global symbols by order of eval
    ''' </summary>
    ''' <remarks>also serves as a list of end points of branches, so to speak: these should not be evaluated at the end of evaluation
    ''' because the last symbol of the branch is either evaluated by them or independent</remarks>
    Private symbolsGlobalIndependent As New List(Of SymbolDefinition)(New SymbolDefinition() {})

    ''' <summary>
    ''' all global symbols that the capsule hosts assigning expressions of.
    ''' </summary>
    ''' <remarks>The key of the dictionary is the associated global symbol</remarks>
    Private symbolsHostedAssigningExpressions As New Dictionary(Of SymbolDefinition, IAssigningExpression)

    ''' <summary>
    ''' list of local symbols in local xs
    ''' </summary>
    ''' <remarks>these symbols provide local SYMBOLIC representation, NOT evaluation. Expressions use these symbols to do that. 
    ''' </remarks>
    Private symbolsLocal As New Dictionary(Of String, SymbolDefinition)

    ''' <summary>
    ''' all the symbols that the capsule is watching the AssigningMathExpressionParsed event for;
    ''' this way the capsule will not process these SymbolChange events;
    ''' this is thanks to the manual evaluation and the AutoEvaluate nature of mathematical expressions
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private symbolsWatchingParsingExpressions As New List(Of SymbolDefinition)(New SymbolDefinition() {})

    Public Event Invalidated As EventHandler

    Private Property AutoEvaluate As Boolean Implements IMathExpressionSystem.AutoEvaluate
        Get
            ' This is always False: the capsule evaluates its symbols only through Evaluate.
            Return False
        End Get
        Set(value As Boolean)
            ' The value cannot be changed; any assignment throws.
            Throw New NotImplementedException("The AutoEvaluate property of an ExpressionSystemCapsule cannot be changed.")
        End Set
    End Property

    ''' <summary>
    ''' the global EXPRESSION SYSTEM this is redirecting VARIABLE to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property ExpressionSystem As IExpressionSystem
        Get
            Return lExpressionSystem
        End Get
        Set(value As IExpressionSystem)
            ' Assigning the same system again is a no-op, which avoids resetting every global
            ' link.
            If lExpressionSystem Is value Then Exit Property

            ' The handler is detached before lExpressionSystem is replaced, because
            ' Me.ExpressionSystem still returns the old system at this point and the handler is
            ' attached to that system's Evaluated event. Swapping the two steps would try to
            ' detach from the new system and leave the old subscription alive.
            If lExpressionSystem IsNot Nothing AndAlso lIsInvalidatedQueued Then
                RemoveHandler CType(Me.ExpressionSystem, ExpressionSystem).Evaluated, AddressOf ExpressionSystem_Evaluated
                lIsInvalidatedQueued = False
            End If
            lExpressionSystem = value

            ' Setting this to Nothing leaves the existing global links in place; they are rebound
            ' when a system is set again, because ResetGlobalSymbol compares each link's system
            ' with the new one.
            If lExpressionSystem IsNot Nothing Then
                ' The keys are copied first because ResetGlobalSymbol removes and re-adds entries
                ' of symbolsGlobal, and enumerating the live key collection while it changes would
                ' throw. Every global key is expected to have a local entry of the same name, so
                ' symbolsLocal(key) is used without a check.
                For Each key As String In symbolsGlobal.ToArrayKeys()
                    ResetGlobalSymbol(symbolsLocal(key), False)
                Next
            End If
        End Set
    End Property

    Private ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IDependentOnSymbol.ExpressionSystemMemberType
        Get
            Return ExpressionSystemMemberTypeEnum.Persistent
        End Get
    End Property

    Private ReadOnly Property GlobalExpressionSystem As ExpressionSystem Implements IMathExpressionSystem.GlobalExpressionSystem
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property Handle As Long
        Get
            Return lHandle
        End Get
    End Property

    ReadOnly Property HasHostedSymbols As Boolean
        Get
            Return symbolsHostedAssigningExpressions.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The keys of symbolsHostedAssigningExpressions are the local definitions, since every Add and
    ''' Remove on it uses sdLocal, not the global symbol.
    ''' </summary>
    ReadOnly Property HostedSymbols As IEnumerable(Of SymbolDefinition)
        Get
            Return symbolsHostedAssigningExpressions.Keys
        End Get
    End Property

    ReadOnly Property HostedSymbolCount As Integer
        Get
            Return symbolsHostedAssigningExpressions.Count
        End Get
    End Property

    ReadOnly Property IsGlobal As Boolean Implements IMathExpressionSystem.IsGlobal
        Get
            Return True
        End Get
    End Property

    ReadOnly Property IsInvalidatedQueued As Boolean
        Get
            Return lIsInvalidatedQueued
        End Get
    End Property

    ''' <summary>
    ''' the list of local symbols
    ''' </summary>
    ''' <param name="key"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property LocalSymbols(key As String) As SymbolDefinition
        Get
            ' The lookup throws KeyNotFoundException for an unknown key; HasSymbol can be checked
            ' first.
            Return symbolsLocal(key)
        End Get
    End Property

    Friend ReadOnly Property LocalSymbols As IEnumerable(Of String)
        Get
            Return symbolsLocal.Keys
        End Get
    End Property

    Friend ReadOnly Property LocalSymbolsCount As Integer
        Get
            Return symbolsLocal.Count
        End Get
    End Property

    ReadOnly Property Parent As Object
        Get
            Return lParent
        End Get
    End Property

    ''' <summary>
    ''' when an expression is added to the expression system, the symbols in it has already been processed and local and global symbol has been added;
    ''' all the xsc has to do is to add a reference to the expression into the expression list.
    ''' </summary>
    ''' <param name="mx"></param>
    ''' <remarks></remarks>
    Private Sub AddExpression(mx As IExpression) Implements IExpressionSystem.AddExpression
        expressions.Add(mx)
    End Sub

    ''' <summary>
    ''' called by the host object, this will add the global symbols to host
    ''' </summary>
    ''' <param name="globalSymbols"></param>
    ''' <remarks>the global symbols will be copied to a local list, and evaluated in its raw form initially
    ''' So this can be added without causing actual assignments to apply</remarks>
    Public Sub AddGlobalSymbols(globalSymbols As IEnumerable(Of String))

        'go through all the global symbols to be added
        For Each globalSymbol As String In globalSymbols

            'if already in the collection, nothing to do
            If Not symbolsLocal.ContainsKey(globalSymbol) Then

                'create new LOCAL symbol
                Dim sdLocal As New SymbolDefinition(globalSymbol)

                'add the local symbol first
                symbolsLocal.Add(sdLocal.Symbol, sdLocal)

                ' The local entry must already be in symbolsLocal at this point, because
                ' ResetGlobalSymbol leads to ResetHostedExpression, which looks the local symbol
                ' up by name and would throw otherwise. Names already present are skipped, so
                ' duplicates in globalSymbols are harmless.
                ResetGlobalSymbol(sdLocal, True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' creates a local symbol; only created if absolutely necessary
    ''' </summary>
    ''' <param name="symbol"></param>
    ''' <returns></returns>
    ''' <remarks>used when the capsule needs an "out of reach" symbol to temporaily store a value
    ''' processes symbolsGlobal if same symbol already exists as a global symbol</remarks>
    Public Function CreateLocalSymbol(symbol As String) As SymbolDefinition

        ' An existing symbol that was linked to a global one is cut loose from it. Its dependency
        ' registration and its hosted assignment are removed, and it stays a purely local symbol.
        If symbolsLocal.ContainsKey(symbol) Then
            CreateLocalSymbol = symbolsLocal(symbol)
            If symbolsGlobal.ContainsKey(symbol) Then
                Dim sd As SymbolDefinition = symbolsGlobal(symbol)
                SymbolDefinition.RemoveDependentExpression(sd, Me)
                symbolsGlobal.Remove(symbol)
                RemoveHostedExpression(symbolsLocal(symbol), sd)
            End If
        Else
            ' A new symbol created here gets no global link, unlike those created through
            ' GetSymbolDefinition.
            CreateLocalSymbol = New SymbolDefinition(symbol)
            symbolsLocal.Add(CreateLocalSymbol.Symbol, CreateLocalSymbol)
        End If

    End Function


    Public Sub Clear()

        'make sure no events are dispatched for the symbolsGlobal content
        ignoreSymbolChanged = True

        'remove all expressions
        Dim mxs() As IExpression = expressions.ToArray()
        For Each mx As IExpression In mxs

            ' Only math expressions are detached from this capsule; others are just removed.
            If GetType(IMathExpression).IsAssignableFrom(mx.GetType()) Then
                CType(mx, IMathExpression).SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
            End If
            RemoveExpression(mx)

        Next

        'now remove every local symbol
        Dim sds(symbolsLocal.Count - 1) As SymbolDefinition
        symbolsLocal.Values.CopyTo(sds, 0)
        For Each sd As SymbolDefinition In sds
            RemoveSymbol(sd)
        Next

        ' The handler is detached while lExpressionSystem still refers to the system that raised
        ' the subscription.
        If lExpressionSystem IsNot Nothing Then
            If lIsInvalidatedQueued Then
                RemoveHandler CType(Me.ExpressionSystem, ExpressionSystem).Evaluated, AddressOf ExpressionSystem_Evaluated
                lIsInvalidatedQueued = False
            End If
        End If

        lExpressionSystem = Nothing
        ignoreSymbolChanged = False


    End Sub

    ''' <summary>
    ''' remove all symbols that are NOT PERSISTENT and host no other member
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearFreeSymbols()
        ' This uses the same snapshot as in Clear, since RemoveSymbol changes symbolsLocal during
        ' the loop.
        Dim sds(symbolsLocal.Count - 1) As SymbolDefinition
        symbolsLocal.Values.CopyTo(sds, 0)
        For Each sd As SymbolDefinition In sds
            If sd.IsFreeForRemoval Then
                RemoveSymbol(sd)
            End If
        Next
    End Sub

    ''' <summary>
    ''' this is the evaluation routine of the coordinating expression system
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Evaluate()
        'first 
        ' -make sure nothing is waiting for the External Expression System to evaluate

        If lIsInvalidatedQueued Then
            ' An explicit evaluation brings the local values up to date, so any pending
            ' invalidation is cancelled instead of being raised later.
            RemoveHandler CType(Me.ExpressionSystem, ExpressionSystem).Evaluated, AddressOf ExpressionSystem_Evaluated
            lIsInvalidatedQueued = False
        End If

        'Then, we evaluate all the end points
        'It is less complicated to evaluate the last symbol in the branch FIRST
        Dim sdGlobal, sdLocal As SymbolDefinition
        ' The previous flag value is saved and restored, so a call made while notifications are
        ' already suppressed does not re-enable them on exit. The same pattern is used in
        ' ResetHostedExpression.
        Dim igno As Boolean = ignoreSymbolChanged
        If Not igno Then
            ignoreSymbolChanged = True
        End If
        For Each sdGlobal In symbolsGlobalIndependent
            sdLocal = symbolsLocal(sdGlobal.Symbol)
            ' The value is written to the local symbol only when it differs from the current one,
            ' which avoids triggering a change where nothing changed. A failed evaluation carries
            ' the global validation log onto the local symbol as an error.
            If sdGlobal.Evaluate() Then
                If sdGlobal.Value <> sdLocal.Value Then SymbolDefinition.SetConstant(sdLocal, sdGlobal.Value)
            Else
                SymbolDefinition.SetConstantError(sdLocal, sdGlobal.ValidationLog)
            End If
        Next
        If Not igno Then
            ignoreSymbolChanged = False
        End If

        'Then for all the other symbols (not off an endpoint), we evaluate them normally
        ' -this should guarantee that ALL symbols are evaluated
        For Each sd As SymbolDefinition In symbolsLocal.Values
            ' Functional, not-evaluable and table symbols are skipped. Every other local symbol is
            ' evaluated, including those that hold hosted copies of global expressions.
            Select Case sd.AssignmentType
                Case SymbolAssignmentTypeEnum.FunctionalExpression, SymbolAssignmentTypeEnum.NotEvaluable, SymbolAssignmentTypeEnum.Table
                Case Else
                    sd.Evaluate()
            End Select
        Next
        'Note that there is a flaw in this process. In a series of assigning symbols, 
        'the next symbol relies on the previous symbol. 
        'Therefore, as a rule their values should be calculated before the next symbol is processed. 
        'However, the later symbols wouldn't be processed until the current one completes. 
        'This is where the AutoEvaluate flag has caused problem. 
        'Normally, you'd think that by setting the xss 
        'to the each of the mathematical expressions the parser will automatically initiate the 
        'evaluation of the following expression, thus causing the evaluation of the 
        'entire list to complete since the current one would and should identify 
        'itself as an OutDated expression, thus calling for its evaluation. 
        'But we really haven't planned it that way. 
        'We'll take care of the evaluation ourselves, so we block the AutoEvaluation 
        'on the start of the evaluation process and re-establish it only when done
        'processing everything.  

    End Sub

    Private Sub EvaluateOutdatedExpressions() Implements IExpressionSystem.Evaluate

        ' This always throws, because evaluation of outdated expressions is never driven through
        ' this interface member.
        Throw New NotImplementedException("The AutoEvaluate property of an ExpressionSystemCapsule is permanently False; the EvaluateOutdatedExpressions method is not supposed to be called.")

    End Sub

    Private Sub NotifyEvaluationOutdated(mx As IExpression) Implements IExpressionSystem.NotifyEvaluationOutdated
        ' should never be called; capsules are for evaluated symbol definitions
    End Sub

    ''' <summary>
    ''' This handler is one-shot: it detaches itself before raising Invalidated, so the event fires
    ''' once per queued change, on the next global evaluation.
    ''' </summary>
    Private Sub ExpressionSystem_Evaluated(sender As Object, e As EventArgs)
        RemoveHandler CType(Me.ExpressionSystem, ExpressionSystem).Evaluated, AddressOf ExpressionSystem_Evaluated
        lIsInvalidatedQueued = False
        RaiseEvent Invalidated(Me, e)
    End Sub

    ''' <summary>
    '''creates a symbol definition when called if it doesn't exist yet, 
    ''' otherwise return the existing symbol
    ''' </summary>
    ''' <param name="symbol">string that indicates the symbol</param>
    ''' <returns>SymbolDefinition with either a defined or error condition</returns>
    ''' <remarks>It is NEVER called to retrieve a GLOBAL SYMBOL, since by the time
    ''' the reverse symbolsLocal mSymbolDef link to the SymbolDefinition constituing the Global symbol,
    ''' the symbol is already hosted locally. </remarks>
    Private Function GetSymbolDefinition(symbol As String) As SymbolDefinition Implements IMathExpressionSystem.GetSymbolDefinition
        'first check if SymbolDefinition exists and return it if so
        'otherwise create one on-the-fly and add it, and initialize it

        GetSymbolDefinition = Nothing

        ' A missing symbol is created, told that this capsule is its system, and then linked to a
        ' global symbol of the same name. The linking step does nothing while no expression system
        ' is set.
        If symbolsLocal.ContainsKey(symbol) Then
            GetSymbolDefinition = symbolsLocal(symbol)
        Else
            GetSymbolDefinition = New SymbolDefinition(symbol)
            symbolsLocal.Add(symbol, GetSymbolDefinition)
            'set the xss, so that the SD can react to requests for dependent expression search and so on
            GetSymbolDefinition.ExpressionSystem = Me
            'no need to assign a value to it; the evaluate needs be called

            ResetGlobalSymbol(GetSymbolDefinition, True)
        End If

    End Function

    Private Sub GlobalSymbol_AssigningMathExpressionParsed(sender As Object, e As EventArgs)
        'if sender Is a symbolsGlobal symbol:
        ' Take into consideration if a expression is assigned to the symbolsGlobal symbol

        Dim sdGlobal As SymbolDefinition = CType(sender, SymbolDefinition)
        ' The local entry exists, because this handler is attached only in ResetHostedExpression
        ' for a symbol that has one, and is detached in RemoveHostedExpression.
        Dim sdLocal As SymbolDefinition = symbolsLocal(sdGlobal.Symbol)

        RemoveHostedExpression(sdLocal, sdGlobal)
        ResetHostedExpression(sdGlobal)

        ' A change to an object reference does not invalidate the owner. Every other assignment
        ' type queues an Invalidated event for the next global evaluation.
        If sdGlobal.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
            QueueInvalidated()
        End If

    End Sub

    Friend Function HasSymbol(symbol As String) As Boolean Implements IMathExpressionSystem.HasSymbol

        'checks if the symbol xss has the Symbol in his list, true if so
        Return symbolsLocal.ContainsKey(symbol)

    End Function

    ''' <summary>
    ''' this function checks if the the symbolsGlobal symbol is hosted by this expression as an assigning expression
    ''' </summary>
    ''' <param name="xsc"></param>
    ''' <param name="mx"></param>
    ''' <returns></returns>
    ''' <remarks>A symbolsGlobal Symbol is redirected locally as a local symbol but also internally as an ExpressionSymbol
    ''' If the symbol has an assigned expression on a global level, the local symbol will have the same assigned expression
    ''' *BUT* being a symbolsLocal symbol, it needs be hosted locally. The only question remains when, or more exactly how
    ''' will it be detected that a global symbol is locally retained.(If statement) </remarks>
    Friend Shared Function IsLocalDependent(xsc As ExpressionSystemCapsule, mx As MathExpression) As Boolean

        ' An expression that is not valid for the dependency list is treated as locally dependent,
        ' so it is hosted here rather than read from the global system.
        If Not mx.isValidForDepList Then Return True

        'for each local symbol in the host xss, we will check if the symbolsGlobal symbol
        ' is dependent on same
        For Each sd As SymbolDefinition In xsc.symbolsLocal.Values
            If IsLocalDependent(mx, sd) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns True when mx reaches a symbol named like sdLocal, directly or through the assigning
    ''' expressions of the symbols it invokes. A circular assignment also returns True, before any
    ''' recursion. For example, with local b1, a global X = 22+b1 is dependent, and a global Y = 2*X
    ''' is dependent too, through the recursion into X.
    ''' </summary>
    Friend Shared Function IsLocalDependent(mx As MathExpression, sdLocal As SymbolDefinition) As Boolean

        'basically checks of the global symbol either has the same symbol as the local or 
        'a global symbol that depends on the local symbol

        'first easy check: the symbol being checked against is the object of the assignment
        ' OR one of the symbols invoked by on of the symbols assignments depends on
        ' an invoked symbol is an assignment OR
        If MathExpression.CheckForCircularAssignment(mx) Then Return True

        'the test is initially evaluated based the equality of the two symbols (the assigning and the assigned symbol)
        '  later it is tested based on the later declaration in a symboldefinition (in the iteration)
        Dim sName As String = sdLocal.Symbol
        'so either a symbol depends on itself, 
        Dim sa As SymbolAssignmentTypeEnum

        Dim sd As SymbolDefinition

        'first see if one of the invoked symbols is the symbol itself;
        ' this indicates the expression depends locally
        ' BUT if it's not, we can also check the need for locally hosting the expression
        ' if the invoked symbol is an Expression System (!), recurse into its assigning expression
        ' this means EXTERNAL global expression system symbol determines if a parent symbol
        ' be notified (seen above) 
        ' so, BAD EXAMPLE:
        ' ExternX global = 22+b1 Where b1 is a local symbol in the xsc, but global in the XS
        ' XSC1 local = 2*X
        ' XSC2 local = X

        'NOTE:
        ' X, being a symbolsLocal symbol MUST BE CREATED on-the-fly when we come across it 
        '  (since there is no symbolsGlobal reference to it)

        For Each sd In mx.SymbolsInvoked

            sa = sd.AssignmentType

            ' The test compares names, not instances, because the local and global definitions of
            ' one symbol are separate objects that share the same name.
            If sName = sd.Symbol Then
                Return True

            ElseIf sa = SymbolAssignmentTypeEnum.MathExpression OrElse
              sa = SymbolAssignmentTypeEnum.FunctionalExpression Then

                'note: we shouldn't have to validate each time
                If IsLocalDependent(CType(sd.AssigningExpression, MathExpression), sdLocal) Then
                    Return True
                End If
            End If

        Next

        ' This is a second pass over the textual dependencies. Only SymbolAsText dependencies
        ' carry a symbol definition, so every other kind is skipped.
        For Each dep As MathExpression.Dependency In mx.Dependencies

            'get the dependent item for any dependency; just one for now
            'the only kind of object that is passed here (mx) is a math expressions;
            'and the dependency object is ghost variable object
            If dep.DependencyType <> DependencyTypeEnum.SymbolAsText Then Continue For

            'sd is the name used in the formula context
            sd = CType(dep, MathExpression.DependencySymbolAsText).Symbol

            sa = sd.AssignmentType

            If sName = sd.Symbol Then
                Return True

            ElseIf sa = SymbolAssignmentTypeEnum.MathExpression OrElse
              sa = SymbolAssignmentTypeEnum.FunctionalExpression Then

                If IsLocalDependent(CType(sd.AssigningExpression, MathExpression), sdLocal) Then
                    Return True
                End If
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Handles are issued in creation order (1, 2, 3, ...) from a counter shared by all capsules.
    ''' </summary>
    Public Sub New(parent As Object)

        lParent = parent
        lHandle = nextHandle
        nextHandle += 1

    End Sub

    ''' <summary>
    ''' this method resets the SymbolAssignmentType of a local symbol if the expression system
    ''' notifies a change in the SymbolAssignemntType property of the corresponding local symbolsGlobal white box
    ''' </summary>
    ''' <param name="sdGlobal"></param>
    ''' <remarks>this should be required 
    ''' ==> symbolsGlobal does not exist and local symbol is hosting an expression from a DEPENDENT EXPRESSION type;
    ''' later the symbolsGlobal whitebox (expression system) symbol will come into being and the assigning expression
    ''' will resume being hosted; the local symbol would not have the assignment type of the symbolsGlobal symbol
    ''' </remarks>
    Private Sub NotifySymbolAssignmentTypeChanged(sdGlobal As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged

        'this method should reset the process of hosting and DEPENDING on an expression hosted by the parent list, BUT NOT BY the current xss
        'however, in cases like a CalcException, this isn't the case. So we have to check the HOSTING xss for the symbolsGlobal symbol and if it's hosted here
        'we will NOT re-link it.External Linkage is a UNI-DIRECTIONAL relationship
        If Not symbolsLocal.ContainsKey(sdGlobal.Symbol) Then Exit Sub

        ' The check above guarantees that the local entry exists.
        Dim sdLocal As SymbolDefinition = symbolsLocal(sdGlobal.Symbol)

        RemoveHostedExpression(sdLocal, sdGlobal)
        ResetHostedExpression(sdGlobal)

        If sdGlobal.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then QueueInvalidated()

    End Sub

    Private Sub NotifySymbolEvaluationChanged(sdGlobal As SymbolDefinition, e As EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged

        'this means if the will be in charge of the symbol (bound to)
        ' then we want to be notified when the value changes. Not all symbols are necessarily bound to an expression system
        'multiple xscs can host it, by connecting to the symbolsGlobal ONE TIME ONLY for all XSCs and the XS;
        'the listener here is  ExpressionSystem

        'only do not process the symbol change if
        '  if the math expression is being called to assign a value to the symbol or
        '  the expression is the last one in a multi-symbol expression (meaning we're at the endpoint
        ' of a multi-symbol/multi-expression linkage

        If Not ignoreSymbolChanged Then

            'in this case the symbol is waiting for the AssigningMathExpressionParsed event to be fired
            If symbolsWatchingParsingExpressions.Contains(sdGlobal) Then Exit Sub

            'the events are not ignored: this is not an assignment expression evaluation of a multiple expression assignment
            ' by a math expression which hosts a symbol that the ESC is waiting on to evaluate, an expression which the ESC
            ' expects to evaluate the value of the symbol at the end.
            'A recursive call by one of the symbols during the "ClearFreeSymbols" execution 
            If Not symbolsLocal.ContainsKey(sdGlobal.Symbol) Then Exit Sub

            'what we do is try to dissociate symbolsLocal and its mathematical expression from the mathematical expression being parsed
            ' by the coordinating expression system 
            Dim sdLocal As SymbolDefinition = symbolsLocal(sdGlobal.Symbol)

            RemoveHostedExpression(sdLocal, sdGlobal)
            ResetHostedExpression(sdGlobal)

            If sdGlobal.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
                QueueInvalidated()
            End If

        End If

    End Sub

    Private Sub NotifyHostedSymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IExpressionSystem.NotifySymbolAssignmentTypeChanged

    End Sub

    Private Sub NotifySymbolFreed(sd As SymbolDefinition) Implements IExpressionSystem.NotifySymbolFreed
    End Sub

    ''' <summary>
    ''' This has no effect unless the global system is a concrete ExpressionSystem, since only that
    ''' type exposes the Evaluated event. The flag makes the call idempotent: the handler is
    ''' attached at most once, so many changes between two global evaluations produce a single
    ''' Invalidated event.
    ''' </summary>
    Private Sub QueueInvalidated()
        If ExpressionSystem Is Nothing OrElse
                lIsInvalidatedQueued OrElse
                Not GetType(ExpressionSystem).IsAssignableFrom(Me.ExpressionSystem.GetType()) Then
            Return
        End If

        lIsInvalidatedQueued = True
        AddHandler CType(Me.ExpressionSystem, ExpressionSystem).Evaluated, AddressOf ExpressionSystem_Evaluated
    End Sub

    ''' <summary>
    ''' an expression remove is initiated when the expression wants to remove a symbol from 
    ''' A symbol can be removed when an expression's parsing does not deem it necessary to use it
    ''' </summary>
    ''' <param name="mx"></param>
    ''' <remarks>The expression must be initiated in the hosting both when it wants to add a symbol or remove a symbol from its 
    ''' internal symbol list</remarks>
    Private Sub RemoveExpression(mx As IExpression) Implements IExpressionSystem.Remove
        ' Symbol dependencies are released before the expression leaves the list.
        mx.RemoveSymbolDependencies()
        expressions.Remove(mx)
    End Sub

    ''' <summary>
    ''' called when a member is no longer hosting an expression, which happens when the 
    ''' symbolLocal local symbol member has no external linkage;
    ''' and if the sdGlobal has no other members
    ''' </summary>
    ''' <param name="sdLocal"></param>
    ''' <param name="sdGlobal"></param>
    ''' <remarks>Removed the hosted expression only</remarks>
    Private Sub RemoveHostedExpression(sdLocal As SymbolDefinition, sdGlobal As SymbolDefinition)

        'note: by default a local symbol will not acquire nor inherit an Assigning expression from an
        ' external linked symbol. Therefore, the event processing will not and is not affected.

        If symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            ' For a math expression, the copy is detached from this capsule and watching of the
            ' global symbol's parse stops before the assignment is removed from the local symbol.
            Dim gmx As IAssigningExpression = symbolsHostedAssigningExpressions(sdLocal)

            With gmx
                Select Case .ExpressionType
                    Case ExpressionTypeEnum.MathExpression
                        CType(gmx, MathExpression).SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                        RemoveHandler sdGlobal.AssigningMathExpressionParsed, AddressOf GlobalSymbol_AssigningMathExpressionParsed
                        symbolsWatchingParsingExpressions.Remove(sdGlobal)
                        SymbolDefinition.RemoveAssigningExpression(sdLocal, gmx)
                    Case Else
                        SymbolDefinition.RemoveAssigningExpression(sdLocal, gmx)
                End Select
            End With
            symbolsHostedAssigningExpressions.Remove(sdLocal)
        End If
        ' The global symbol leaves the independent list even when nothing was hosted for it, so
        ' Evaluate stops copying its value.
        If symbolsGlobalIndependent.Contains(sdGlobal) Then symbolsGlobalIndependent.Remove(sdGlobal)

    End Sub
    ''' <summary>
    ''' remove a symbol from the symbol management database of the expression system if it is not used by any other member
    ''' </summary>
    ''' <param name="sdLocal">the symbol to be removed</param>
    ''' <remarks></remarks>
    Private Sub RemoveSymbol(sdLocal As SymbolDefinition)

        ' The local entry is removed first. A global link, if any, is then released and its hosted
        ' expression removed, and finally the definition is detached and disposed.
        symbolsLocal.Remove(sdLocal.Symbol)
        If symbolsGlobal.ContainsKey(sdLocal.Symbol) Then

            Dim sd As SymbolDefinition = symbolsGlobal(sdLocal.Symbol)

            SymbolDefinition.RemoveDependentExpression(sd, Me)
            symbolsGlobal.Remove(sdLocal.Symbol)

            RemoveHostedExpression(sdLocal, sd)
        End If

        sdLocal.ExpressionSystem = Nothing
        sdLocal.Dispose()

    End Sub

#Region "High Level External Property Link"

    ''' <summary>
    ''' this is forwarding method: The ExpressionSystem returns a list of symbols that are filtered
    ''' according to their type and returns a valid symbol with the pattern when present
    ''' </summary>
    ''' <remarks>This takes the strings from the ExpressionSystem but extracts the FUNCTION NAMES;  
    ''' </remarks>
    Private Sub RequestSymbolFunctionNames(rgx As System.Text.RegularExpressions.Regex, ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolFunctionNames

        'this will extract the symbol array from the ExpressionSystem
        lExpressionSystem.RequestSymbolFunctionNames(rgx, lst)


    End Sub

    ''' <summary>
    ''' this is a forwarding method:
    ''' The ExpressionSystem returns a list of symbols
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RequestSymbolNames(functionArgSpecialType As FunctionArgSpecialTypeEnum, rgx As System.Text.RegularExpressions.Regex _
                                  , tbls As IEnumerable(Of Table), ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolNames


        'this will extract the symbol array from the ExpressionSystem
        lExpressionSystem.RequestSymbolNames(functionArgSpecialType, rgx, tbls, lst)

    End Sub

#End Region


    ''' <summary>
    ''' adds or resets the symbolsGlobal symbol if addIfNotExisting is True, and the methods will add it, 
    ''' otherwise only resets the link if it exists
    ''' </summary>
    ''' <param name="sdLocal"></param>
    ''' <remarks></remarks>
    Private Sub ResetGlobalSymbol(sdLocal As SymbolDefinition, forceAdd As Boolean)
        'basically, the global symbol is valid ONLY if this ExpressionSystem is 
        'linked to the main xs

        'so basically, if there are more than one hosting members, which one of them
        'is chosen is irrelevant (all will be notified the same way anyway);
        'Just updated the symbol and readding or creating the symbol if it already does not exist

        If lExpressionSystem Is Nothing Then Exit Sub

        Dim isNewGlobal As Boolean
        Dim sdGlobal As SymbolDefinition

        If symbolsGlobal.ContainsKey(sdLocal.Symbol) Then

            sdGlobal = symbolsGlobal(sdLocal.Symbol)

            ' An existing link is rebuilt only when the global definition belongs to a different
            ' expression system than the current one. A link to the current system is kept, and
            ' only its hosted expression is refreshed below.
            If sdGlobal.ExpressionSystem IsNot Me.lExpressionSystem Then

                'quickly remove that dependence on the old one
                SymbolDefinition.RemoveDependentExpression(sdGlobal, Me)
                'but since this is a change in the SymbolAssignmentType for ALL MEMBER XS 
                ' and that SymbolAssignmentType is assigned to the LocalSymbol
                ' we must call this method 
                'and get ready to recalculate based on the new database source
                symbolsGlobal.Remove(sdLocal.Symbol)
                ' The hosted expression of the old global definition is dropped before a
                ' definition is fetched from the new system, so no handler or independent-list
                ' entry still refers to the old one.
                RemoveHostedExpression(sdLocal, sdGlobal)

                sdGlobal = Me.lExpressionSystem.GetSymbolDefinition(sdLocal.Symbol)

                'since the global symbol was removed, the local expression must be removed
                'therefore this must be added after the symbolsGlobal is reset
                symbolsGlobal.Add(sdLocal.Symbol, sdGlobal)

                isNewGlobal = True

            End If

        Else

            'this is a local change; for example create a symbol anyway if not found
            If Not forceAdd Then Exit Sub

            sdGlobal = Me.lExpressionSystem.GetSymbolDefinition(sdLocal.Symbol)
            symbolsGlobal.Add(sdLocal.Symbol, sdGlobal)

            'this is an addition of the chain from local to global
            isNewGlobal = True

        End If

        ' The hosted expression is always rebuilt, even when the link itself did not change, so
        ' the local symbol takes on the current assignment type of the global symbol.
        ResetHostedExpression(sdGlobal)

        If isNewGlobal Then
            ' Dependency registration happens only for a newly created link. Resetting an existing
            ' link therefore never registers this capsule twice on the same global symbol.
            SymbolDefinition.AddDependentExpression(sdGlobal, Me)
        End If

    End Sub

    ''' <summary>
    ''' Resets the hosted expression when a new global symbol replaced another in a previous ExpressionSystem,
    ''' This can be an expensive operation so it is done sparingly, only when a symbolsGlobal symbol is replaced by another
    ''' or when AutoEvaluate is explicitly disabled on the symbolsGlobal symbol while the ExpressionSystems's flag
    ''' IgnoreSymbolChanged flag is set
    ''' </summary>
    ''' <param name="sdGlobal"></param>
    ''' <remarks>
    ''' The symbol Assignment must have values:
    ''' 0- AutoEvaluate property changes to an expression when 
    '''   1.the value has already been assigned automatically, but it is outdated by virtue of
    '''     changing the value of its invoked constituent symbols; or a constituent symbol is retyped as an object;
    '''     or the symbolsGlobal symbol is unassigned outside the local expressionSystem symbolsLocal)
    '''   2.The symbol is a DEPENDENT EXPRESSION type you assign the value of a symbolsGlobal symbol which is:
    '''     a.an unassigned symbol (symbolsLocal symbols associated with table and tables)
    '''     b.an unassigned symbol invoking external (in the expression system's) symbols
    '''    In both cases, the actual assignment takes place only when the required symbols are created
    ''' </remarks>
    Private Sub ResetHostedExpression(sdGlobal As SymbolDefinition)

        ' A local entry of the same name is required here; callers add it before linking the
        ' global symbol.
        Dim sdLocal As SymbolDefinition = symbolsLocal(sdGlobal.Symbol)

        Dim igno As Boolean = ignoreSymbolChanged

        'first remove existing expression if any
        If Not igno Then ignoreSymbolChanged = True
        ' The old hosted expression is removed with notifications suppressed, so detaching it does
        ' not re-enter this capsule through NotifySymbolEvaluationChanged.
        RemoveHostedExpression(sdLocal, sdGlobal)
        If Not igno Then ignoreSymbolChanged = False

        With sdGlobal

            Select Case .AssignmentType
                Case SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.FunctionalExpression
                    'with a functional expression, the expression always becomes dependent on the calling XS
                    'but with a math expression, the source of this dependency must be investigated.

                    Dim sourcexs As MathExpression = CType(sdGlobal.AssigningExpression, MathExpression)
                    ' A functional expression is always hosted locally. A math expression is
                    ' hosted only when it reaches one of this capsule's local symbols, because
                    ' only then can its result differ from the global value. Otherwise the global
                    ' value is copied over as a constant.
                    If .AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression _
                          OrElse IsLocalDependent(Me, sourcexs) Then

                        Dim xs As New MathExpression
                        MathExpression.SetExpressionSystem(xs, Me, ExpressionSystemMemberTypeEnum.Persistent)

                        ' Only the input text is copied, not the parsed expression, so the copy is
                        ' parsed against this capsule's symbols rather than the global ones.
                        xs.InputString = sourcexs.InputString

                        SymbolDefinition.AddAssigningExpression(sdLocal, xs)

                        symbolsHostedAssigningExpressions.Add(sdLocal, xs)

                        'add item to list of symbol definitions waiting for a parse
                        AddHandler CType(sdGlobal, SymbolDefinition).AssigningMathExpressionParsed, AddressOf GlobalSymbol_AssigningMathExpressionParsed
                        ' From here on the capsule ignores value changes of this global symbol and
                        ' rebuilds the hosted copy when the global assigning expression is parsed
                        ' again.
                        symbolsWatchingParsingExpressions.Add(sdGlobal, False)

                    Else

                        'not detaching them; just send them to the last evaluation queue 
                        'add item to list of symbol definition objects dependent on symbolsLocal symbols
                        symbolsGlobalIndependent.Add(sdGlobal, False)

                        If Not igno Then ignoreSymbolChanged = True
                        If sdGlobal.Evaluate() Then
                            SymbolDefinition.SetConstant(sdLocal, sdGlobal.Value)
                        Else
                            SymbolDefinition.SetConstantError(sdLocal, sdGlobal.ValidationLog)
                        End If
                        If Not igno Then ignoreSymbolChanged = False

                    End If

                ' Nothing is hosted for these types, so the local symbol keeps no assigning
                ' expression.
                Case SymbolAssignmentTypeEnum.NotEvaluable, SymbolAssignmentTypeEnum.None
                    ' not supposed to exist

                Case SymbolAssignmentTypeEnum.ObjectReference
                    'construct ObjRefExpression object
                    Dim oxs As New ObjRefExpression

                    ' The local ObjRefExpression refers to the same object as the global one; the
                    ' object itself is not copied.
                    oxs.Object = CType(sdGlobal.AssigningExpression, ObjRefExpression).Object

                    symbolsHostedAssigningExpressions.Add(sdLocal, oxs)

                    SymbolDefinition.AddAssigningExpression(sdLocal, oxs)

                Case SymbolAssignmentTypeEnum.Table
                    Dim tx As Table = CType(sdGlobal.AssigningExpression, Table)

                    ' The same Table instance is attached to both the local and the global symbol.
                    SymbolDefinition.AddAssigningExpression(sdLocal, tx)

                    symbolsHostedAssigningExpressions.Add(sdLocal, tx)

                ' An undefined global symbol is added to the independent list so that Evaluate
                ' keeps copying its value, and its value is copied once right away.
                Case Else
                    'symbol is in an UNDEFINED state

                    'add the symbolsGlobal symbol to the list of symbols which computes a value immediately
                    symbolsGlobalIndependent.Add(sdGlobal, False)
                    If Not igno Then ignoreSymbolChanged = True
                    If sdGlobal.Evaluate() Then
                        SymbolDefinition.SetConstant(sdLocal, sdGlobal.Value)
                    Else
                        SymbolDefinition.SetConstantError(sdLocal, sdGlobal.ValidationLog)
                    End If
                    If Not igno Then ignoreSymbolChanged = False

            End Select
        End With

    End Sub

    Public Overrides Function ToString() As String
        ' For handle 1234 the text starts with "xsc(1,234)"; the group separator follows the
        ' current culture.
        Return "xsc(" & lHandle.ToString("#,##0") & ") parent: " & lParent.ToString
    End Function

End Class
End Namespace
