Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary.MathExpressions.ObjectModel

Namespace MathExpressions

  ''' <summary>
  ''' The central storage place for MathExpressions entries.
  ''' </summary>
  Public Class ExpressionSystem
    Implements IExpressionSystem

#Region " Private Members "

    Private lAutoEvaluate As Boolean = True
    Private lExpressions As New UniqueList(Of IExpression)
    Private lEvaluationMonitor As ProcessMonitorClass
    Private evaluatingExpression As IExpression
    Private isEvalCircular As Boolean
    Private lIsEvaluating As Boolean
    Private lIsOpen As Boolean
    Private lPersistentConstants As Dictionary(Of String, IAssigningExpression)
    Private outdatedEvaluations As New List(Of IExpression)
    Private lSatelliteSystems As List(Of ExpressionSystem)
    Private lSuppressEvaluation As Boolean
    Private lSymbolDefinitions As New Dictionary(Of String, SymbolDefinition)
    Private lValidationLog As String

    ''' <summary>
    ''' References the persistent ExpressionSystem that provides global constants and symbols for all ExpressionSystems.
    ''' If Nothing, returns this expression system.
    ''' </summary>
    Friend ReadOnly Property GlobalExpressionSystem() As ExpressionSystem Implements IMathExpressionSystem.GlobalExpressionSystem
      Get
        ' A global system is its own global, so this never returns Nothing.
        If lGlobalExpressionSystem Is Nothing Then
          Return Me
        Else
          Return lGlobalExpressionSystem
        End If
      End Get
    End Property

#End Region

#Region " Shared Members "

    ''' <summary>
    ''' The font family used for displaying mathematical symbols.
    ''' </summary>
    Public Shared ReadOnly Property FontFamilySymbol() As FontFamily
      Get
        Return TextRenderer.FontFamilySymbol
      End Get
    End Property

    ''' <summary>
    ''' Request help topics for mathematics operators.
    ''' </summary>
    Public Shared Function GetOperatorHelpTopics(img As Image) As HelpTopic()
      ' Returns three topics in fixed order: arithmetic, logical, special. Each item ends with a
      ' blank line.
      Dim str As String = ""
      Dim lst As New List(Of HelpTopic)
      Dim heading As String

      heading = "Arithmetic Operators"
      str = ""
      str &= "* + (Plus) numerical and matrix addition and concatenation of strings (text)" & vbLf & vbLf
      str &= "* - (Minus) numerical and matrix subtraction; not valid for other data types." & vbLf & vbLf
      str &= "* `^ (PowerOf) raises the preceding number or matrix to the power specified by the following number; not valid for other data types." & vbLf & vbLf
      str &= "* `/ (DividedBy) numerical division. For matrices, this operator is equivalent to multiplying by the inverse of the matrix following the '/' operator. This operator is not valid for other data types." & vbLf & vbLf
      str &= "* `* (Times) numerical and matrix multiplication; not valid for other data types." & vbLf & vbLf
      lst.Add(New HelpTopic(heading, str, img), False)

      heading = "Logical Operators" & vbLf & vbLf
      str = ""
      str &= "* > (GreaterThan) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* >= (GreaterThanOrEqual) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* < (LessThan) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* <= (LessThanOrEqual) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* <> (NotEqual) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* =? (Equals) logical comparison operator between numbers, matrices or between strings." & vbLf & vbLf
      str &= "* `^= (EqualsApprox) determines whether two text values are equal using a wildcard comparison (the 'Like' operator in Visual Basic http://msdn.microsoft.com/en-us/library/swf8kaxw.aspx)." & vbLf & vbLf
      str &= "* & (And) indicates whether both operands are True (displayed as an upside-down 'U' in the formatted expression)." & vbLf & vbLf
      str &= "* `/& (Or) indicates whether either operand is True (displayed as a 'U' in the formatted expression)." & vbLf & vbLf
      lst.Add(New HelpTopic(heading, str, img), False)

      heading = "Special Operators" & vbLf & vbLf
      str = ""
      str &= "* = (Assign) assigns a value to a symbol." & vbLf & vbLf
      str &= "* , (Comma) separates function arguments and matrix (array) columns." & vbLf & vbLf
      str &= "* ; (Semicolon) separates matrix (array) rows." & vbLf & vbLf
      str &= "* : (Colon) range operator between two numbers. Three numbers may be used to additionally indicate increment, e.g. 1:10->[1,2,3...10] and 1:10:0.1->[1,1.1,1.2...10]. In the context of table entries, the colon operator may be used to enumerate columns." & vbLf & vbLf
      str &= "* -> (RequestForValue) Displays the result of the expression." & vbLf & vbLf
      str &= "* [a\_0,0\_, a\_0,1\_; a\_1,0\_, a\_1,1\_] (Square brackets) Used for defining a matrix (array)." & vbLf & vbLf
      str &= "* a{i,j} (Curly brackets) Used for refering to the elements of an array, an alias for the \isub\i function." & vbLf & vbLf
      str &= "* table{i,j} (Curly brackets) Used for refering to the elements of a table, an alias for the \isub\i and \isubtable\i functions." & vbLf & vbLf
      lst.Add(New HelpTopic(heading, str, img), False)

      Return lst.ToArray
    End Function

    ''' <summary>
    ''' Rewrites ptrn in place into a regex that matches the symbol as a whole word with any number
    ''' of leading "~". For example, "x" and "~~x" both become "~*\bx\b", which matches "x" and "~x"
    ''' in "2*~x+x" but not "xy". A pattern of only tildes is returned as that many tildes.
    ''' </summary>
    Public Shared Sub AppendSymbolSearchPattern(ByRef ptrn As String)
      ' for finding symbols with wildcard patterns:
      If ptrn.StartsWith("~") Then
        ' already wildcard
        Dim i As Integer
        Dim j As Integer = ptrn.Length
        ' Counts the leading tildes.
        While i < j AndAlso ptrn(i) = "~" : i += 1 : End While
        If i = j Then
          ptrn = "~".PadRight(i, "~"c)
        Else
          ptrn = "~*\b" & ptrn.Substring(i) & "\b"
        End If
      Else
        ' add wildcard
        ptrn = "~*\b" & ptrn & "\b"
      End If
    End Sub

#End Region

#Region " Contained Objects "

    ''' <summary>
    ''' Monitors the progress of a computation.
    ''' </summary>
    Public Class ProcessMonitorClass

#Region " Private Members "

      ''' <summary>
      ''' One monitor instance is shared by the global system and all its satellites, so these
      ''' fields describe whichever system is currently evaluating.
      ''' </summary>
      Private lFractionCompleteSubItem As Double
      Private lFractionCompleteXS As Double
      Private lExpressionSystem As ExpressionSystem
      Private lProcessType As ProcessTypeEnum
      Private lStatus As String
      Private lSubItem As Object

#End Region

      Public Event StatusChanged As StatusChangedEventHAndler

#Region " Public Properties "

      Public ReadOnly Property FractionComplete() As Double
        Get
          ' Sub-item progress takes precedence whenever a SubItem is set.
          If lSubItem Is Nothing Then
            Return lFractionCompleteXS
          Else
            Return lFractionCompleteSubItem
          End If
        End Get
      End Property

      Public Property FractionCompleteSubItem() As Double
        Get
          Return lFractionCompleteSubItem
        End Get
        Set(value As Double)
          lFractionCompleteSubItem = value
          Dim eventType As EventTypeEnum
          ' Only exact 0 and 1 map to Begin and End. Any other value, including out-of-range ones,
          ' reports Continue.
          Select Case value
            Case 0 : eventType = EventTypeEnum.Begin
            Case 1 : eventType = EventTypeEnum.End
            Case Else : eventType = EventTypeEnum.Continue
          End Select
          UpdateStatus(eventType)
        End Set
      End Property

      Public Property FractionCompleteXS() As Double
        Get
          Return lFractionCompleteXS
        End Get
        Set(value As Double) 'measured in a range between 0 and 1
          lFractionCompleteXS = value
          Dim eventType As EventTypeEnum
          Select Case value
            Case 0 : eventType = EventTypeEnum.Begin
            Case 1 : eventType = EventTypeEnum.End
            Case Else : eventType = EventTypeEnum.Continue
          End Select
          UpdateStatus(eventType)
        End Set
      End Property

      Public Property ExpressionSystem() As ExpressionSystem
        Get
          Return lExpressionSystem
        End Get
        Set(value As ExpressionSystem)
          lExpressionSystem = value
          ' Switching systems restarts the system-level fraction, and Nothing reports End.
          lFractionCompleteXS = 0
          UpdateStatus(If(value Is Nothing, EventTypeEnum.End, EventTypeEnum.Begin))
        End Set
      End Property

      Public ReadOnly Property Status() As String
        Get
          Return lStatus
        End Get
      End Property

      Public Property SubItem() As Object
        Get
          Return lSubItem
        End Get
        Set(value As Object)
          lSubItem = value
          ' Nothing for a Double is 0, so a new sub-item starts at 0%.
          lFractionCompleteSubItem = Nothing
          UpdateStatus(If(value Is Nothing, EventTypeEnum.End, EventTypeEnum.Begin))
        End Set
      End Property

      Public Property ProcessType() As ProcessTypeEnum
        Get
          Return lProcessType
        End Get
        Set(value As ProcessTypeEnum)
          lProcessType = value
        End Set
      End Property

#End Region

#Region " Private Members "

      Private Sub UpdateStatus(eventType As EventTypeEnum)
        ' End only resets ProcessType to None; Status keeps its last text.
        If eventType = EventTypeEnum.End Then
          lProcessType = ProcessTypeEnum.None
        Else
          Select Case lProcessType
            Case ProcessTypeEnum.Evaluation : lStatus = "Evaluating "
            Case ProcessTypeEnum.Layout : lStatus = "Laying out "
            Case Else : lStatus = ""
          End Select
          If lExpressionSystem IsNot Nothing Then
            ' Example: Evaluation at 0.4 gives "Evaluating ExpressionSystem 40%". ToString("0")
            ' rounds, so 0.996 shows 100%.
            lStatus &= lExpressionSystem.ToString & " " & (lFractionCompleteXS * 100).ToString("0") & "%"
          End If
          If lSubItem IsNot Nothing Then
            ' The sub-item part is joined with ", ", e.g. "Evaluating ExpressionSystem 40%, item
            ' 50%".
            If lStatus <> "" Then lStatus &= ", "
            lStatus &= lSubItem.ToString & " " & (lFractionCompleteSubItem * 100).ToString("0") & "%"
          End If
        End If
        ' Raised on every change, End included, after Status has been updated.
        RaiseEvent StatusChanged(Me, New StatusChangedEventArgs(eventType))
      End Sub

#End Region

#Region " Contained Objects "

      Public Enum EventTypeEnum : Begin : [Continue] : [End] : End Enum

      Public Enum ProcessTypeEnum : None : Evaluation : Layout : End Enum

      Public Delegate Sub StatusChangedEventHAndler(sender As Object, e As StatusChangedEventArgs)

      Public Class StatusChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property EventType() As EventTypeEnum
          Get
            Return lEventType
          End Get
        End Property
        Private lEventType As EventTypeEnum
        Public Sub New(eventType As EventTypeEnum)
          lEventType = eventType
        End Sub
      End Class

#End Region

    End Class

#End Region

#Region " Constructor / Destructor "

    Public Sub New()
      Me.New(Nothing)
    End Sub

    ''' <param name="xsGlobal">
    ''' Can be Nothing (reference to a "Global" ExpressionSystem). If another populated ExpressionSystem is
    ''' given, this expression system will inherit the global constants of the given expression system.
    ''' </param>
    Public Sub New(xsGlobal As ExpressionSystem)
      ' Only a global system creates lPersistentConstants, lSatelliteSystems and its own monitor.
      ' In a satellite the first two stay Nothing and the monitor is shared.
      If xsGlobal Is Nothing Then
        AddDefaultConstants()
        lGlobalExpressionSystem = Nothing
        lSatelliteSystems = New List(Of ExpressionSystem)
        lEvaluationMonitor = New ProcessMonitorClass
      Else
        ' xsGlobal must itself be global, since a satellite has no lSatelliteSystems or
        ' lPersistentConstants to use here.
        lGlobalExpressionSystem = xsGlobal
        lGlobalExpressionSystem.lSatelliteSystems.Add(Me, False)
        ' Each global constant gets a symbol definition in this system's own dictionary, bound to
        ' the same constant instance.
        For Each psDef As KeyValuePair(Of String, IAssigningExpression) In xsGlobal.lPersistentConstants
          SymbolDefinition.AddAssigningExpression(GetSymbolDefinition(psDef.Key), psDef.Value)
        Next
        lEvaluationMonitor = xsGlobal.EvaluationMonitor
      End If
    End Sub

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Occurs after full or partial evaluation of the outdated expressions
    ''' of this ExpressionSystem.
    ''' </summary>
    Public Event Evaluated As EventHandler

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' "Real-time" status monitor (optional).
    ''' </summary>
    ''' <value>The monitor is assigned by the GlobalExpressionSystem.
    ''' Thus, the monitor (or its properties) may be accessed
    ''' from every ExpressionSystem in an application.</value>
    Public ReadOnly Property EvaluationMonitor() As ProcessMonitorClass
      Get
        Return lEvaluationMonitor
      End Get
    End Property

    ''' <summary>
    ''' Indicates whether the expression system is automatically updated after changes.
    ''' </summary>
    Public Overridable Property AutoEvaluate() As Boolean Implements IMathExpressionSystem.AutoEvaluate
      Get
        Return lAutoEvaluate
      End Get
      Set(ByVal value As Boolean)
        lAutoEvaluate = value
      End Set
    End Property

    ''' <summary>
    ''' Adds a persistent ExpressionItem to this ExpressionSystem.
    ''' </summary>
    ''' <param name="mx">An ExpressionItem that is not yet bound to an
    ''' ExpressionSystem.</param>
    Friend Sub AddExpression(mx As IExpression)
      ' Only persistent expressions are stored; any other type is rejected with an exception, the
      ' same rule Remove applies.
      If mx.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
        Throw New Exception("ExpressionSystemMemberType must be Persistent.")
      Else
        lExpressions.Add(mx)
      End If
    End Sub

    Private Sub IExpressionSystem_AddExpression(mx As IExpression) Implements IExpressionSystem.AddExpression
      AddExpression(mx)
    End Sub

    ''' <summary>
    ''' Called from the constructor while lGlobalExpressionSystem is still Nothing, so IsGlobal is
    ''' True and the tables receive this system as owner.
    ''' </summary>
    Private Sub AddDefaultConstants()
      lPersistentConstants = New Dictionary(Of String, IAssigningExpression)
      lPersistentConstants.Add("~p", New ConstantExpression(GeneralValue.GetNew(Math.PI)))
      lPersistentConstants.Add("e", New ConstantExpression(GeneralValue.GetNew(Math.E)))
      lPersistentConstants.Add("%", New ConstantExpression(GeneralValue.GetNew(0.01)))
      lPersistentConstants.Add("AISC", New TableStatic(Me, "AISC", "ShapesAISC.txt"))
      lPersistentConstants.Add("WoodShapes", New TableStatic(Me, "WoodShapes", "ShapesWood.txt"))
      lPersistentConstants.Add("WoodMaterials", New TableStatic(Me, "WoodMaterials", "WoodMaterials.txt"))
      ' The dictionary is filled first, then every key is bound to a local symbol definition.
      For Each psName As String In lPersistentConstants.Keys
        SymbolDefinition.AddAssigningExpression(Me.GetSymbolDefinition(psName), lPersistentConstants(psName))
      Next
    End Sub

    ''' <summary>
    ''' Adds an function alias to a registered function, usually to store the arguments in the functionExpression.
    ''' If an existing Function name is given, a <see cref="FunctionalExpression">MathExpressions.FunctionExpression</see>
    ''' will be created from the aliasfunctionExpression (if it doesn't already exist) and assigned to the alias (symbol).
    ''' </summary>
    ''' <param name="alias">The function alias, i.e. a new symbol that you want to assign to the function expression represented by <paramref name="functionKeyName">functionKeyName</paramref>.
    ''' There are restrictions for function assignments including that the <paramref name="functionKeyName">functionKeyName</paramref>.
    ''' must either be an existing function name or an existing <see cref="FunctionalExpression">MathExpressions.FunctionExpression</see>
    ''' with all positional arguments assigned.
    ''' </param>
    ''' <param name="functionKeyName">The name of an existing function or a <see cref="FunctionalExpression">MathExpressions.FunctionExpression</see>
    ''' depending on restrictions stated for <paramref name="alias">alias</paramref>. See <paramref name="alias">alias</paramref> for restrictions.
    ''' If a <see cref="FunctionalExpression">MathExpressions.FunctionExpression</see>
    ''' is given, then the alias will have the same arguments as the function expression and the same function function.
    ''' </param>
    ''' <param name="errorMessage">Returns an error message if the function alias cannot be created.</param>
    ''' <returns>Return True if the alias has succesfully been registered.</returns>
    Public Function AddFunctionAlias([alias] As String, functionKeyName As String, ByRef errorMessage As String) As Boolean
      ' The alias is registered in the shared FunctionManager collection first. On failure that
      ' call supplies errorMessage and nothing here changes.
      If Not FunctionManager.FunctionCollection.AddFunctionAlias([alias], functionKeyName, errorMessage) Then Return False
      If lSymbolDefinitions.ContainsKey([alias]) Then
        Dim sdef As SymbolDefinition = lSymbolDefinitions([alias])
        ' An existing local symbol with the alias name but no assignment is refreshed so it
        ' resolves to the function. Only this system's symbols are checked.
        If sdef.AssignmentType = SymbolAssignmentTypeEnum.None Then
          SymbolDefinition.UpdateAssignmentProperty(sdef)
        End If
      End If
      Return True
    End Function

    ''' <summary>
    ''' Remove all symbol definitions.
    ''' </summary>
    Public Sub Clear()
      ' Expressions go first so their symbol dependencies are released before the definitions are
      ' disposed. Each Remove shrinks the list, hence index 0.
      While lExpressions.Count > 0
        Remove(lExpressions(0))
      End While
      ' Values are copied because RemoveSymbol removes from the dictionary during the loop. An
      ' empty dictionary gives a zero-length array.
      Dim syms(lSymbolDefinitions.Count - 1) As SymbolDefinition
      lSymbolDefinitions.Values.CopyTo(syms, 0)
      For Each sd As SymbolDefinition In syms
        RemoveSymbol(sd)
      Next
    End Sub

    Public Sub ClearDuplicateOutdatedExpressions()
      outdatedEvaluations.ClearDuplicates()
    End Sub

    ''' <summary>
    ''' Creates the symbol locally when missing and adds the constant as an assigning expression.
    ''' </summary>
    Public Sub DefineConstant(symbol As String, value As GeneralValue)
      SymbolDefinition.AddAssigningExpression(GetSymbolDefinition(symbol), New ConstantExpression(value))
    End Sub

    Public Sub Dispose()
      ' Only the global system owns lPersistentConstants.
      If IsGlobal Then lPersistentConstants.Clear()
      outdatedEvaluations.Clear()
      While lExpressions.Count > 0
        Remove(lExpressions(0))
      End While
      For Each sd As SymbolDefinition In lSymbolDefinitions.ToArrayValues
        RemoveSymbol(sd)
      Next
      ' Unregistering stops the global system's Evaluate from cascading into this system.
      If Not IsGlobal Then lGlobalExpressionSystem.lSatelliteSystems.Remove(Me)
    End Sub

    ''' <summary>
    ''' Evaluates all expressions that are outdated. It is advisable not to call this sub directly.
    ''' The procedure is automatically called where appropriate.
    ''' </summary>
    Public Overridable Sub Evaluate() Implements IExpressionSystem.Evaluate
      ' Calls made while a pass is already running return at once. Expressions reported as
      ' outdated meanwhile are appended to outdatedEvaluations and picked up by the running index
      ' loop.
      If Not lIsEvaluating Then
        ' SuppressEvaluation skips the whole call, including the satellite cascade, and leaves the
        ' queue in place for a later call.
        If lSuppressEvaluation Then Exit Sub
        Dim lastNotificationCount As Integer
        Dim updatedExpressionCount As Integer
        Dim allUpdated As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim mx As IExpression
        Dim dtEval As Date = Date.Now
        While True
          ' Runaway threshold is twice the queue length but at least 200 updates. For example, 30
          ' queued gives 200 and 500 queued gives 1000.
          lastNotificationCount = Math.Max(outdatedEvaluations.Count, 100) * 2
          ' Assigning the system resets FractionCompleteXS to 0 and raises a Begin status on the
          ' shared monitor.
          lEvaluationMonitor.ExpressionSystem = Me
          lIsEvaluating = True
          ' Count is re-read on every iteration because evaluating may queue further expressions
          ' at the end of the list.
          While i < outdatedEvaluations.Count
            ' i / Count lies in [0, 1), so this raises Begin only for i = 0 and Continue
            ' otherwise, never End. For example, 3 of 4 shows 75%.
            lEvaluationMonitor.FractionCompleteXS = i / outdatedEvaluations.Count
            mx = outdatedEvaluations(i)
            ' Entries already evaluated, including duplicates, and entries owned by another system
            ' are skipped and not counted.
            If Not mx.IsEvaluated AndAlso mx.ExpressionSystem Is Me Then
              ' This lets NotifyEvaluationOutdated detect that this expression re-queued itself
              ' during its own evaluation.
              evaluatingExpression = mx
              isEvalCircular = False
              mx.Evaluate()
              If isEvalCircular AndAlso Not mx.IsEvaluated Then
                ' The body runs exactly once, as a single retry before the expression is treated
                ' as circular.
                For j = 0 To 0
                  isEvalCircular = False
                  mx.Evaluate()
                Next
                ' When the retry also fails, the user is told and the expression is taken out of
                ' the queue so the pass can finish.
                If isEvalCircular Then
                  MessageBox.Show("Circular expression: " & mx.ToString, "Circular Expression", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                  outdatedEvaluations.Remove(mx, True)
                  i -= 1
                End If
              End If
              evaluatingExpression = Nothing
              updatedExpressionCount += 1
            End If
            i += 1
            ' The prompt needs both conditions: the update threshold is reached and more than 2
            ' seconds have passed since the call began or since the prompt was last declined.
            If updatedExpressionCount >= lastNotificationCount Then
              Dim ts As TimeSpan = Date.Now - dtEval
              If ts.TotalMilliseconds > 2000 Then
                If MessageBox.Show("It looks like you might be in an infinite loop." & vbLf & vbLf & "Do you want to abort evaluation?", "Infinite loop", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                  If lAutoEvaluate Then
                    AutoEvaluate = False
                    MessageBox.Show("AutoEvaluate is turned off to allow you to find and fix the problem.", "AutoEvaluate turned off", MessageBoxButtons.OK, MessageBoxIcon.Information)
                  End If
                  ' On abort the remaining queue is left as it is. Evaluated is still raised for
                  ' the partial result.
                  lIsEvaluating = False
                  RaiseEvent Evaluated(Me, New EventArgs)
                  lEvaluationMonitor.ExpressionSystem = Nothing
                  If IsGlobal Then
                    For Each xs As ExpressionSystem In lSatelliteSystems
                      xs.Evaluate()
                    Next
                  End If
                  Exit Sub
                End If
                ' Declining restarts the clock and recomputes the threshold from the current queue
                ' length.
                lastNotificationCount = Math.Max(outdatedEvaluations.Count, 100) * 2
                dtEval = Date.Now
              End If
            End If
          End While
          outdatedEvaluations.Clear()
          lIsEvaluating = False
          ' There are at most two passes. The second handles only what Evaluated handlers queued
          ' after the first, and Evaluated is not raised again after it.
          If allUpdated Then Exit While
          RaiseEvent Evaluated(Me, New EventArgs)
          If outdatedEvaluations.Count > 0 Then
            allUpdated = True
            i = 0
          Else
            Exit While
          End If
        End While
        ' Setting Nothing raises End, which resets the monitor's ProcessType to None.
        lEvaluationMonitor.ExpressionSystem = Nothing
        ' Only the global system cascades. Each satellite evaluates its own queue after the global
        ' pass has finished.
        If IsGlobal Then
          For Each xs As ExpressionSystem In lSatelliteSystems
            xs.Evaluate()
          Next
        End If
      End If
    End Sub

    Public Shared Function GetInfoHeader() As String
      Dim doc As String = ""
      ' Width 25 must match the column width used in GetInfo.
      Dim padValue As Integer = 25
      doc &= "Symbol".PadRight(padValue)
      doc &= "Linked".PadRight(padValue)
      doc &= "AssignmentType".PadRight(padValue)
      doc &= "AssigningExpressions".PadRight(padValue)
      doc &= "DependentExpressions".PadRight(padValue)
      doc &= "IsEvaluated".PadRight(padValue)
      doc &= "Value".PadRight(padValue)
      doc &= "IsFreeForRemoval".PadRight(padValue)
      doc &= vbLf
      Return doc
    End Function

    ''' <summary>
    ''' Returns a list of all symbols and types in the expression system.
    ''' </summary>
    Public Function GetInfo() As String
      Dim doc As String = ""
      Dim padValue As Integer = 25
      Dim sds() As SymbolDefinition = lSymbolDefinitions.ToArrayValues
      ' Sorting relies on SymbolDefinition's own comparison.
      Array.Sort(sds)
      For Each sdef As SymbolDefinition In sds
        doc &= sdef.ToString.PadRight(padValue)
        If sdef.Link Is Nothing Then
          doc &= "Not linked".PadRight(padValue)
        Else
          doc &= "Linked".PadRight(padValue)
        End If
        doc &= sdef.AssignmentType.ToString.PadRight(padValue)
        doc &= sdef.AssigningExpressionCount.ToString.PadRight(padValue)
        doc &= sdef.DependentExpressionCount.ToString.PadRight(padValue)
        doc &= sdef.IsEvaluated.ToString.PadRight(padValue)
        ' Unevaluated symbols show their validation log in the Value column.
        If sdef.IsEvaluated Then
          doc &= sdef.Value.ToString.PadRight(padValue)
        Else
          doc &= sdef.ValidationLog.PadRight(padValue)
        End If
        doc &= sdef.IsFreeForRemoval.ToString.PadRight(padValue)
        doc &= vbLf
      Next

      doc &= vbLf
      For Each sdef As SymbolDefinition In sds
        If sdef.AssignmentType = SymbolAssignmentTypeEnum.Table Then
          doc &= Table.GetInfo(sdef.AssigningExpression) & vbLf
        End If
      Next
      Return doc
    End Function

    Public Shared Function GetOperatorDescriptions() As String
      Dim doc As String = ""
      doc &= "Arithmetic Operators" & vbLf
      ' The symbol is padded with dots to 5 characters and the name to 22, e.g. "+...." followed
      ' by "Plus" and 18 dots.
      doc &= "+".PadRight(5, "."c) & "Plus".PadRight(22, "."c) & "numerical and matrix addition and concatination of strings (text)" & vbLf
      doc &= "-".PadRight(5, "."c) & "Minus".PadRight(22, "."c) & "numerical and matrix subtraction; not valid for other data types." & vbLf
      doc &= "^".PadRight(5, "."c) & "PowerOf".PadRight(22, "."c) & "raises the preceding number or matrix to the power specified by the following number; not valid for other data types." & vbLf
      doc &= "/".PadRight(5, "."c) & "DividedBy".PadRight(22, "."c) & "numerical division. For matrices, this operator is equivalent to multiplying by the inverse of the matrix following the '/' operator. This operator is not valid for other data types." & vbLf
      doc &= "*".PadRight(5, "."c) & "Times".PadRight(22, "."c) & "numerical and matrix mulitplication; not valid for other data types." & vbLf
      doc &= vbLf
      doc &= "Logical Operators" & vbLf
      doc &= ">".PadRight(5, "."c) & "GreaterThan".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= ">=".PadRight(5, "."c) & "GreaterThanOrEqual".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= "<".PadRight(5, "."c) & "LessThan".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= "<=".PadRight(5, "."c) & "LessThanOrEqual".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= "<>".PadRight(5, "."c) & "NotEqual".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= "=?".PadRight(5, "."c) & "Equals".PadRight(22, "."c) & "logical comparison operator between numbers, matrices or between strings." & vbLf
      doc &= "^=".PadRight(5, "."c) & "EqualsApprox".PadRight(22, "."c) & "determines whether two text values are equal using a wildcard comparison (the 'Like' operator in Visual Basic http://msdn.microsoft.com/en-us/library/swf8kaxw.aspx)." & vbLf
      doc &= "&".PadRight(5, "."c) & "And".PadRight(22, "."c) & "indicates whether both operands are True (displayed as an upside-down 'U' in the formatted expression)." & vbLf
      doc &= "/&".PadRight(5, "."c) & "Or".PadRight(22, "."c) & "indicates whether either operand is True (displayed as a 'U' in the formatted expression)." & vbLf
      doc &= vbLf
      doc &= "Special Operators" & vbLf
      doc &= "=".PadRight(5, "."c) & "Assign".PadRight(22, "."c) & "assigns a value to a symbol." & vbLf
      doc &= ",".PadRight(5, "."c) & "Comma".PadRight(22, "."c) & "separates function arguments and matrix columns." & vbLf
      doc &= ";".PadRight(5, "."c) & "Semicolon".PadRight(22, "."c) & "separates matrix rows." & vbLf
      doc &= ":".PadRight(5, "."c) & "Colon".PadRight(22, "."c) & "range operator between two numbers. Three numbers may be used to additionally indicate increment, e.g. 1:10->[1,2,3...10] and 1:10:0.1->[1,1.1,1.2...10]. In the context of table entries, the colon operator may be used to enumerate columns." & vbLf
      doc &= "->".PadRight(5, "."c) & "RequestForValue".PadRight(22, "."c) & "Displays the result of the expression." & vbLf
      doc &= "[ ](Square brackets) Used for defining a matrix (array)." & vbLf & vbLf
      doc &= "{ }".PadRight(5, "."c) & " (Curly brackets) Used for refering to the elements of an array or table, an alias for the \isub\i and function." & vbLf & vbLf
      Return doc
    End Function

    ''' <summary>
    ''' Indicates if a symbol is defined in this expression system, or whether its assigning expression is a constant.
    ''' See also: <c>MathExpressions.ExpressionSystem.HasSymbol(String)</c>
    ''' </summary>
    Public Function HasPersistentConstant(symbol As String) As Boolean
      ' lPersistentConstants exists only in the global system, so call this on
      ' GlobalExpressionSystem.
      Return lPersistentConstants.ContainsKey(symbol)
    End Function

    ''' <summary>
    ''' Indicates whether this expression system or any ancestors have a symbol defined.
    ''' The symbol can then be assigned a value or object. 
    ''' </summary>
    Public Function HasSymbol(symbol As String) As Boolean Implements IMathExpressionSystem.HasSymbol
      If lSymbolDefinitions.ContainsKey(symbol) Then Return True
      If IsGlobal Then Return False ' defined symbols are not supported by the global ExpressionSystem
      ' Checks locally, then recursively in the global system. This never creates a symbol.
      Return lGlobalExpressionSystem.HasSymbol(symbol)
    End Function

    ''' <summary>
    ''' Indicates whether this expression system (but NOT its ancestors) have a symbol defined.
    ''' The symbol can then be assigned a value or object. 
    ''' </summary>
    Public Function HasSymbolLocalOnly(symbol As String) As Boolean
      Return lSymbolDefinitions.ContainsKey(symbol)
    End Function

    ''' <summary>
    ''' Retrieves the symbol (SymbolDefinition instance) corresponding to symbol. The symbol definition
    ''' retains an assigns a reference to the MathExpression item.
    ''' If the symbol does not yet exist in the global or local symbols, a new SymbolDefinition will be created.
    ''' </summary>
    ''' <param name="symbol">The symbol to be assigned an expression.</param>
    Public Function GetSymbolDefinition(symbol As String) As SymbolDefinition Implements IMathExpressionSystem.GetSymbolDefinition
      Dim sd As SymbolDefinition = Nothing
      ' Only this system's dictionary is consulted. A miss always creates and registers a new
      ' local definition, even when the global system defines the symbol. Use HasSymbol to test
      ' without side effects.
      If lSymbolDefinitions.ContainsKey(symbol) Then
        Return lSymbolDefinitions(symbol)
      Else
        ' Splits at the first dot: "a.b.c" becomes property "b.c" of base "a", and the base is
        ' created first by recursion. No dot, or only a trailing dot as in "a.", gives a plain
        ' symbol.
        Dim i As Integer = symbol.IndexOf(".")
        If i = -1 OrElse symbol.Length = i + 1 Then
          sd = New SymbolDefinition(symbol)
        Else
          sd = New SymbolDefinitionObjectProperty(symbol, GetSymbolDefinition(symbol.Substring(0, i)), symbol.Substring(i + 1))
        End If
        lSymbolDefinitions.Add(symbol, sd)
        sd.ExpressionSystem = Me
        Return sd
      End If
    End Function

    Public Function GetTable(symbol As String) As Table
      Dim sd As SymbolDefinition
      If lSymbolDefinitions.ContainsKey(symbol) Then
        sd = lSymbolDefinitions(symbol)
      ElseIf IsGlobal OrElse Not lGlobalExpressionSystem.HasSymbol(symbol) Then
        Return Nothing
      Else
        sd = lGlobalExpressionSystem.GetSymbolDefinition(symbol)
      End If
      If sd.AssignmentType = SymbolAssignmentTypeEnum.Table Then Return sd.AssigningExpression
      Return Nothing
    End Function

    ''' <summary>
    ''' Indicates whether this is the global persistent expression system.
    ''' </summary>
    Public ReadOnly Property IsGlobal() As Boolean Implements IMathExpressionSystem.IsGlobal
      Get
        Return lGlobalExpressionSystem Is Nothing
      End Get
    End Property

    ''' <summary>
    ''' Indicates whether the evaluation of expressions is in progress.
    ''' </summary>
    Public ReadOnly Property IsEvaluating() As Boolean
      Get
        Return lIsEvaluating
      End Get
    End Property

    Friend Sub NotifyEvaluationOutdated(mx As IExpression)
      ' During Evaluate this is the expression being evaluated. A report for it means it
      ' invalidated itself, so the circular flag is set instead of queuing it again.
      If evaluatingExpression Is mx Then
        ' evaluating this expression resulted in a recursive call so that this expression is still not evaluated
        isEvalCircular = True
      Else
        ' Only persistent expressions are queued. Duplicates may accumulate; Evaluate skips them
        ' once evaluated, and ClearDuplicateOutdatedExpressions removes them.
        If mx.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then outdatedEvaluations.Add(mx, False)
      End If
    End Sub

    Private Sub IExpressionSystem_NotifyEvaluationOutdated(mx As IExpression) Implements IExpressionSystem.NotifyEvaluationOutdated
      NotifyEvaluationOutdated(mx)
    End Sub

    ''' <summary>
    ''' Inform the ExpressionSystem that the assignment type of the symbol has changed.
    ''' </summary>
    ''' <param name="sd">The symbol whose assignment type changed.</param>
    Friend Sub NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition)
      ' Acts only on persistent constant names whose assignment became None. With no assigning
      ' expression left, the global constant is reattached; otherwise the constant is detached.
      If sd.AssignmentType = SymbolAssignmentTypeEnum.None Then
        Dim dct As Dictionary(Of String, IAssigningExpression)
        If IsGlobal Then
          dct = lPersistentConstants
        Else
          dct = lGlobalExpressionSystem.lPersistentConstants
        End If
        If dct.ContainsKey(sd.Symbol) Then
          If sd.AssigningExpressionCount = 0 Then
            SymbolDefinition.AddAssigningExpression(sd, dct(sd.Symbol))
          Else
            SymbolDefinition.RemoveAssigningExpression(sd, dct(sd.Symbol))
          End If
        End If
      End If
    End Sub

    Private Sub IExpressionSystem_NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IExpressionSystem.NotifySymbolAssignmentTypeChanged
      NotifySymbolAssignmentTypeChanged(sd)
    End Sub

    ''' <summary>
    ''' Inform the ExpressionSystem that the symbol is freed from its assigned value.
    ''' </summary>
    ''' <param name="sd">The symbol that is no longer used.</param>
    Friend Sub NotifySymbolFreed(sd As SymbolDefinition)
      ' A freed persistent constant name gets its constant back instead of being removed, so "e"
      ' and the tables stay defined. Any other freed symbol is dropped and disposed.
      If sd.IsFreeForRemoval Then
        Dim dct As Dictionary(Of String, IAssigningExpression)
        If IsGlobal Then
          dct = lPersistentConstants
        Else
          dct = lGlobalExpressionSystem.lPersistentConstants
        End If
        If dct.ContainsKey(sd.Symbol) Then
          SymbolDefinition.AddAssigningExpression(sd, dct(sd.Symbol))
        Else
          RemoveSymbol(sd)
        End If
      End If
    End Sub

    Private Sub IExpressionSystem_NotifySymbolFreed(sd As SymbolDefinition) Implements IExpressionSystem.NotifySymbolFreed
      NotifySymbolFreed(sd)
    End Sub

    ''' <summary>
    ''' Removes a persistent ExpressionItem from this ExpressionSystem.
    ''' </summary>
    Friend Sub Remove(mx As IExpression)
      If mx.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
        Throw New Exception("ExpressionSystemMemberType must be Persistent.")
      Else
        ' Dependencies are released before the expression leaves the list.
        mx.RemoveSymbolDependencies()
        lExpressions.Remove(mx)
      End If
    End Sub

    Private Sub IExpressionSystem_Remove(mx As IExpression) Implements IExpressionSystem.Remove
      Remove(mx)
    End Sub

    Private Sub RemoveSymbol(sd As SymbolDefinition)
      ' This removes from lSymbolDefinitions, so callers looping over it must loop over a copy.
      lSymbolDefinitions.Remove(sd.Symbol)
      sd.Dispose()
    End Sub

    Public Sub ReplaceReferencedSymbol(symbolDef As SymbolDefinition, oldSymbol As String, newSymbol As String)
      ' Escaping makes regex characters in the old symbol literal. "~" is not escaped, so the "~*"
      ' prefix added next keeps its meaning.
      Dim ptrn As String = System.Text.RegularExpressions.Regex.Escape(oldSymbol)
      AppendSymbolSearchPattern(ptrn)
      Dim rgx As New System.Text.RegularExpressions.Regex(ptrn)
      ' Iterates a snapshot of the dependents, since InputStrings are rewritten while walking
      ' them.
      Dim nodes() As IDependentOnSymbol = symbolDef.DependentExpressions.ToArray
      For Each dp As IDependentOnSymbol In nodes
        If GetType(MathExpression).IsAssignableFrom(dp.GetType) Then
          With CType(dp, MathExpression)
            ' Leading tildes are part of the match, so "~x" is replaced by newSymbol as a whole.
            If rgx.IsMatch(.InputString) Then
              .InputString = rgx.Replace(.InputString, newSymbol)
            End If
          End With
        ElseIf GetType(Table).IsAssignableFrom(dp.GetType) Then
          With CType(dp, Table)
            .ReplaceReferencedSymbol(symbolDef, oldSymbol, newSymbol)
          End With
        End If
      Next
    End Sub

    ''' <param name="rgx">A regular expression indicating which symbols the caller is interested in. If Nothing, all symbols will be returned</param>
    ''' <returns>Return a list of symbols whose value is a FunctionalExpression that meets these criteria:<br />
    ''' rgx.IsMatch(symbol)<br />
    ''' Me.ExpressionSystem = Me.<see cref="MathExpressions.ExpressionSystem.GlobalExpressionSystem">GlobalExpressionSystem</see></returns>
    Public Sub RequestSymbolFunctionNames(rgx As System.Text.RegularExpressions.Regex, ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolFunctionNames
      ' Adds this system's FunctionalExpression symbols, then recurses into the global system. lst
      ' must already exist, and rgx Nothing matches every symbol.
      For Each sd As SymbolDefinition In lSymbolDefinitions.Values
        Select Case sd.AssignmentType
          Case SymbolAssignmentTypeEnum.FunctionalExpression
            If rgx Is Nothing OrElse rgx.IsMatch(sd.Symbol) Then
              lst.Add(sd.Symbol, False)
            End If
        End Select
      Next
      If Not IsGlobal Then lGlobalExpressionSystem.RequestSymbolFunctionNames(rgx, lst)
    End Sub

    ''' <summary>
    ''' Returns a list of symbols according to the type of assignment for the given symbol.
    ''' </summary>
    ''' <param name="tbls">The specified Tables are used for determining the column names. The current table (expression system) instance
    ''' must match Me.<see cref="MathExpressions.ExpressionSystem.GlobalExpressionSystem">GlobalExpressionSystem</see></param>
    Public Sub RequestSymbolNames(functionArgSpecialType As FunctionArgSpecialTypeEnum, rgx As System.Text.RegularExpressions.Regex, tbls As IEnumerable(Of Table), ByRef lst As List(Of String)) Implements IExpressionSystem.RequestSymbolNames

      ' Each level adds its own symbols, then recurses into the global system with the same
      ' arguments.
      Select Case functionArgSpecialType
        Case FunctionArgSpecialTypeEnum.ObjectReference
          For Each sd As SymbolDefinition In lSymbolDefinitions.Values
            Select Case sd.AssignmentType
              Case SymbolAssignmentTypeEnum.ObjectReference
                If rgx Is Nothing OrElse rgx.IsMatch(sd.Symbol) Then
                  lst.Add(sd.Symbol, False)
                End If
            End Select
          Next
        Case FunctionArgSpecialTypeEnum.TablesOnly
          For Each sd2 As SymbolDefinition In lSymbolDefinitions.Values
            Select Case sd2.AssignmentType
              Case SymbolAssignmentTypeEnum.Table
                If rgx Is Nothing OrElse rgx.IsMatch(sd2.Symbol) Then
                  lst.Add(sd2.Symbol, False)
                End If
            End Select
          Next
        Case FunctionArgSpecialTypeEnum.TableColumnsOnly
          ' Only tables owned by this system contribute columns here; tables of the global system
          ' are handled at that level. tbls must not be Nothing for the two column cases.
          For Each tbl As Table In tbls
            If tbl.ExpressionSystem Is Me Then Table.RequestColumnNames(tbl, rgx, True, lst)
          Next
        Case FunctionArgSpecialTypeEnum.TableColumnsIncluded
          For Each tbl As Table In tbls
            If tbl.ExpressionSystem Is Me Then Table.RequestColumnNames(tbl, rgx, True, lst)
          Next
          For Each sd As SymbolDefinition In lSymbolDefinitions.Values
            Select Case sd.AssignmentType
              ' FunctionalExpression symbols are never listed here; RequestSymbolFunctionNames
              ' covers them.
              Case SymbolAssignmentTypeEnum.IConstant, SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.ObjectReference, SymbolAssignmentTypeEnum.Table
                If rgx Is Nothing OrElse rgx.IsMatch(sd.Symbol) Then
                  lst.Add(sd.Symbol, False)
                End If
            End Select
          Next
        Case Else
          For Each sd As SymbolDefinition In lSymbolDefinitions.Values
            Select Case sd.AssignmentType
              Case SymbolAssignmentTypeEnum.IConstant, SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.ObjectReference, SymbolAssignmentTypeEnum.Table
                If rgx Is Nothing OrElse rgx.IsMatch(sd.Symbol) Then
                  lst.Add(sd.Symbol, False)
                End If
            End Select
          Next
      End Select
      If Not IsGlobal Then lGlobalExpressionSystem.RequestSymbolNames(functionArgSpecialType, rgx, tbls, lst)
    End Sub

    ''' <summary>
    ''' Assigns TableName a unique table name for the given expression system.
    ''' While this procedure is also called by the <see cref="Table.OnExpressionSystem(ExpressionSystem)" /> event,
    ''' the event calls this procedure only of the current TableName was Nothing and is thus not checked for uniqueness with this expression system.
    ''' Thus, this procedure assigns a unique name only to a persistent expression table that is newly added or joined to this expression system.
    ''' </summary>
    Public Sub SetUniqueTableName(tbl As Table)
      Dim baseName As String = "Table"
      Dim i As Integer = 1
      ' Picks the first free "TableN" from 1, checked across this and the global system. Gaps are
      ' reused: with only Table2 defined, the result is Table1.
      While HasSymbol(baseName & i.ToString)
        i += 1
      End While
      ' The table is opened only for the rename and returned to its previous state.
      Dim wasOpen As Boolean = tbl.IsOpen
      If Not wasOpen Then tbl.Open()
      tbl.InputStringTableName = baseName & i.ToString
      If Not wasOpen Then tbl.Close()
    End Sub

    Public Overrides Function ToString() As String
      ' This text appears in the monitor's status line.
      Return "ExpressionSystem"
    End Function

#End Region

#Region " Dependency Properties "

    Public ReadOnly Property Count() As Integer
      Get
        ' Counts persistent expressions, not symbol definitions.
        Return lExpressions.Count
      End Get
    End Property

    ''' <summary>
    ''' Indicates whether the given expression belongs to this expression system.
    ''' </summary>
    Default Public ReadOnly Property HasExpression(x As IExpression) As Boolean
      Get
        Return lExpressions.Contains(x)
      End Get
    End Property

    ''' <summary>
    ''' Returns the ExpressionItems in this expression system.
    ''' </summary>
    Public ReadOnly Property Expressions() As IEnumerable(Of IExpression)
      Get
        Return lExpressions
      End Get
    End Property

    Public ReadOnly Property PersistentConstants(symbol As String) As IAssigningExpression
      Get
        ' Only the global system has this dictionary. A missing symbol throws
        ' KeyNotFoundException.
        Return lPersistentConstants(symbol)
      End Get
    End Property

    ''' <summary>
    ''' Returns the ExpressionSystems for which this ExpressionSystem is the <see cref="MathExpressions.ExpressionSystem.GlobalExpressionSystem">GlobalExpressionSystem</see>.
    ''' </summary>
    Public ReadOnly Property SatelliteSystems() As ReadOnlyList(Of ExpressionSystem)
      Get
        Return lSatelliteSystems.ReadOnlyList()
      End Get
    End Property

    Private lGlobalExpressionSystem As ExpressionSystem

    Public Property SuppressEvaluation() As Boolean
      Get
        Return lSuppressEvaluation
      End Get
      Set(value As Boolean)
        lSuppressEvaluation = value
      End Set
    End Property

    Public ReadOnly Property SymbolDefinitions() As IEnumerable(Of SymbolDefinition)
      Get
        Return lSymbolDefinitions.Values
      End Get
    End Property

    Public ReadOnly Property ValidationLog() As String
      Get
        Return lValidationLog
      End Get
    End Property

#End Region

  End Class

End Namespace
