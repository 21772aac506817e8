' Declares the shared contracts, enums and delegate types that the application framework,
' charting, printing, math-expression, property-editor and spell-check code build on; the file
' contains no executable logic. VB merges the four MathExpressions blocks into one namespace,
' while the last group of types sits directly in the root namespace. The interfaces couple through
' their signatures: expressions report to an IExpressionSystem, symbols notify IDependentOnSymbol
' members, and components and boxes raise Changed through IRaisesObjectChangedEvent. Several enums
' have gaps, duplicate values or a declaration order that differs from numeric order, so their
' numbers matter more than their positions.
Option Strict On

Namespace ApplicationFramework

    ''' <summary>
    ''' Components report edits through the inherited Changed event plus their own Deleted and
    ''' name-validation events. CompareTo is declared here rather than inherited from IComparable,
    ''' so an IComponent counts as IComparable only if its class also implements that interface.
    ''' </summary>
    Public Interface IComponent
        Inherits IRaisesObjectChangedEvent

        Event Deleted As EventHandler
        Event NameValidating As ValidatingEventHandler
        Event NameValidated As ValidatingEventHandler

        Property Description() As String
        ''' <summary>
        ''' The properties written as table columns by ComponentBase.WriteTable; Nothing means none.
        ''' </summary>
        ReadOnly Property IOPropertyNames() As String()
        ReadOnly Property IsValid() As Boolean
        Property Name() As String
        ReadOnly Property Status() As String
        ReadOnly Property UpdateStatusOnChange() As Boolean
        Property ValidationLog() As String
        ''' <summary>
        ''' Close returns success as a Boolean and can hand back a text explanation through the
        ''' ByRef status argument; callers that omit it get the empty default.
        ''' </summary>
        Function Close(Optional ByRef status As String = "") As Boolean
        Function CompareTo(ByVal obj As Object) As Integer
        ''' <summary>
        ''' The ListChangedEventArgs type here is not System.ComponentModel's, so it can carry this
        ''' file's ListChangedType values rather than the framework's.
        ''' </summary>
        Sub Dictionary_Changed(ByVal dict As Object, ByVal e As ListChangedEventArgs)
        Sub Open()
        Sub NotifyDeleted()
        Sub ReadSpecialData(ByVal sr As IO1.Rdr)
        Sub SetCustomTableProperty(ByVal propertyName As String, ByVal propertyValue As String)
        Sub WriteSpecialData(ByVal sw As System.IO.StreamWriter)
        Sub UpdateStatus()
    End Interface

    ''' <summary>
    ''' The string-keyed Default Item sits beside the integer index inherited from IList through
    ''' IBindingList, so dict("name") looks up by key and dict(0) by position.
    ''' </summary>
    Public Interface IComponentDictionary
        Inherits ComponentModel.IBindingList

        ReadOnly Property InvalidComponents() As ReadOnlyList(Of IComponent)
        Default ReadOnly Property Item(ByVal key As String) As IComponent
        Function ContainsKey(ByVal key As String) As Boolean
        Function GetNew() As IComponent
        Function GetValidName() As String
        ''' <summary>
        ''' Reports validity as the result and the reason through the ByRef errMsg, so one call
        ''' gives both the check and the message to show.
        ''' </summary>
        Function NameIsValid(ByVal name As String, ByRef errMsg As String) As Boolean
    End Interface

End Namespace

Namespace Charting

    Public Delegate Sub GraphAreaMouseEventHandler(ByVal sender As Object, ByVal e As GraphAreaMouseEventArgs)

    ''' <summary>
    ''' The first five members after None are distinct powers of two, so Vector Or TextContext gives
    ''' 9 and a bit test such as (context And LineContext) &lt;&gt; 0 isolates one pass.
    ''' </summary>
    Public Enum GraphicsContextEnum
        None = 0
        Vector = 1
        Bitmap = 2
        ''' <summary>
        ''' The series drawing passes: lines and markers, texts, and area fills.
        ''' </summary>
        LineContext = 4
        TextContext = 8
        Foreground = 16
        ''' <summary>
        ''' All combines every value above. The enum has no Flags attribute, so bitwise
        ''' combinations are not formally declared.
        ''' </summary>
        All = 31
    End Enum

    Public Interface ISeries
        Inherits IBoundingBox

        ReadOnly Property Chart() As ChartRenderer
        ReadOnly Property ErrorMessage() As String
        ReadOnly Property HasError() As Boolean
        ReadOnly Property IsSelectable() As Boolean
        ReadOnly Property IsValidLayout() As Boolean
        ReadOnly Property LegendImageSize() As SizeF
        ReadOnly Property LegendLayoutArea() As RectangleF
        Property IgnoreForAutoExtents() As Boolean
        Property IsFaded() As Boolean
        Property IsSelected() As Boolean
        Property LegendLocation() As LegendLocationEnum
        Property Name() As String
        Property RenderTextMode() As TextRenderer.RenderModeEnum
        Sub CalculateLegendLayoutSize(ByVal g As Graphics)
        ''' <summary>
        ''' Returns whether layout succeeded and reports through the ByRef isTransparent whether the
        ''' series needs transparency, so one call gives the caller both.
        ''' </summary>
        Function Layout(ByRef isTransparent As Boolean) As Boolean
        Sub Draw(ByVal g As Graphics, ByVal context As GraphicsContextEnum)
        Sub DrawPointLabels(ByVal g As Graphics)
        Sub DrawSwatch(ByVal g As Graphics, ByVal bounds As RectangleF, ByVal scale As Single)
        Sub SetLegendLayoutLocation(ByVal x As Single, ByVal y As Single)
    End Interface

    ''' <summary>
    ''' Values come in bands of ten: chart 1-2, graph 10-11, legend 21-23, axis 31-37 and series
    ''' 40-43. Integer division by ten gives the band, for example AxisTickLabel 37 \ 10 = 3, and a
    ''' new member should keep to its band.
    ''' </summary>
    Public Enum ItemTypeEnum
        None = 0
        ChartArea = 1
        ChartTitle = 2
        GraphArea = 10
        GraphBorder = 11
        LegendArea = 21
        LegendBorder = 22
        LegendEntry = 23
        Axis = 31
        AxisTitle = 32
        AxisMajorGridline = 33
        AxisMinorGridline = 34
        AxisMajorTick = 35
        AxisMinorTick = 36
        AxisTickLabel = 37
        Series = 40
        SeriesFaded = 41
        SeriesSelected = 42
        SeriesLabel = 43
    End Enum

    Public Enum LegendLocationEnum
        None = 0
        Internal = 1
        External = 2
    End Enum

    ''' <summary>
    ''' Shares its name with MathExpressions.ValueTypeEnum but not its members, so a file importing
    ''' both namespaces has to qualify the name. Numeric is 0, so an unset field reads as Numeric.
    ''' </summary>
    Public Enum ValueTypeEnum
        Numeric = 0
        Category = 1
        [Date] = 2
    End Enum

End Namespace

Namespace Printing

    Public Interface IPrintContextProvider
        Sub SetupPrintContext(ByVal contextArgs As Object)
    End Interface

    Public Interface IPrintableComponent
        Sub PrintPage(ByVal e As PrintPageEventArgs, ByVal customArgs As Object)
    End Interface

    Public Enum PrintContextEnum
        Preview = 0
        Print = 1
    End Enum

    ''' <summary>
    ''' Unlike the other handlers here, this delegate has no sender parameter; a handler receives
    ''' only the page arguments.
    ''' </summary>
    Public Delegate Sub PrintPageEventHandler(ByVal e As PrintPageEventArgs)

    Public Delegate Sub PrintRequestEventHandler(ByVal sender As Object, ByVal e As PrintRequestEventArgs)

End Namespace

Namespace MathExpressions

    Public Interface IExpressionSystemMember
        ReadOnly Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum
    End Interface

    ''' <summary>
    ''' Implementers supply a format string chosen per number, so different magnitudes of n can be
    ''' shown in different formats.
    ''' </summary>
    Public Interface IRenderToString
        Function GetNumberFormat(ByVal n As Double) As String
    End Interface

    ''' <summary>
    ''' What a symbol needs of the expression that assigns it; ConstantExpression has only this.
    ''' </summary>
    Public Interface IAssigningExpression
        Inherits IExpressionSystemMember

        Event EvaluationChanged As EventHandler
        ReadOnly Property ExpressionType() As ExpressionTypeEnum
    End Interface

    ''' <summary>
    ''' Joins the assignment contract with string rendering and adds font, evaluation and editing
    ''' state.
    ''' </summary>
    Public Interface IExpression
        Inherits IAssigningExpression, IRenderToString

        Event RenderModeChanged As EventHandler

        ReadOnly Property ExpressionSystem() As IExpressionSystem
        Property InputString() As String
        ReadOnly Property IsEvaluated() As Boolean
        Property IsUserEditing() As Boolean
        ReadOnly Property IsValid() As Boolean
        Property RenderArrayCompact() As Boolean
        Property RenderTextMode() As RenderTextModeEnum
        ReadOnly Property SymbolDefAssigned() As SymbolDefinition
        ReadOnly Property ValidationLog() As String
        Function Evaluate() As Boolean
        Function GetFont(ByVal level As Integer, ByVal context As FontContextEnum) As Font
        ''' <summary>
        ''' This GetFont overload also returns font metrics through the ByRef fm, measured with the
        ''' supplied Graphics.
        ''' </summary>
        Function GetFont(ByVal level As Integer, ByVal context As FontContextEnum, ByVal g As Graphics, ByRef fm As FontManager.FontMetrics) As Font
        Sub RemoveSymbolDependencies()
        Sub SetFont(ByVal family As FontFamily, ByVal size As Single)
    End Interface

    Public Interface IExpressionSystem
        Inherits IMathExpressionSystem

        Sub AddExpression(ByVal mx As IExpression)
        Sub Evaluate()
        Sub NotifyEvaluationOutdated(ByVal mx As IExpression)
        Sub NotifySymbolAssignmentTypeChanged(ByVal sd As SymbolDefinition)
        Sub NotifySymbolFreed(ByVal sd As SymbolDefinition)
        Sub Remove(ByVal mx As IExpression)
        ''' <summary>
        ''' lst is passed ByRef, so an implementation can fill the caller's list or replace it with
        ''' a new instance.
        ''' </summary>
        Sub RequestSymbolFunctionNames(ByVal rgx As System.Text.RegularExpressions.Regex, ByRef lst As List(Of String))
        ''' <summary>
        ''' The special-type value limits which kinds of names are collected, the Regex filters them
        ''' by pattern, and tbls supplies the tables whose names or columns may be included.
        ''' </summary>
        Sub RequestSymbolNames(ByVal functionArgSpecialType As FunctionArgSpecialTypeEnum, ByVal rgx As System.Text.RegularExpressions.Regex, ByVal tbls As IEnumerable(Of Table), ByRef lst As List(Of String))
    End Interface

    ''' <summary>
    ''' NonNumeric is 0, so it has no bit of its own: HasFlag(NonNumeric) is true for every value,
    ''' and the only test for it is equality with 0. Numeric Or SameUnits gives 3.
    ''' </summary>
    <Flags()>
    Friend Enum ArrayPropertiesEnum
        NonNumeric = 0
        Numeric = 1
        SameUnits = 2
        MixedUnits = 4
    End Enum

    Public Enum AtomTypeEnum
        None = 0
        [Operator] = 1
        LeftParen = 2
        RightParen = 3
        Number = 4
        [Boolean] = 5
        [Date] = 6
        Text = 7
        [Function] = 8
        RequestForValue = 9
        Symbol = 10
        Units = 11
        LeftBracket = 12
        RightBracket = 13
        Array = 14
        Comment = 15
        Illegal = 16
        LeftBracketCurly = 17
        RightBracketCurly = 18
    End Enum

    Public Enum DependencyTypeEnum
        None = 0
        FunctionObjProp = 1
        Table = 2
        SymbolAsText = 3
        ConstantExpression = 4
    End Enum

    ''' <summary>
    ''' All is 0, so a DisambiguatorEnum field left unset means All.
    ''' </summary>
    Public Enum DisambiguatorEnum
        All = 0
        First = 1
        Last = 2
        Max = 3
        Min = 4
        MaxAbs = 5
        Avg = 6
    End Enum

    Public Enum ExpressionSystemMemberTypeEnum
        None = 0
        [ReadOnly] = 1
        Persistent = 2
    End Enum

    ''' <summary>
    ''' ConstantAssignment is 0 and therefore the value of an unset field.
    ''' </summary>
    Public Enum ExpressionTypeEnum
        ConstantAssignment = 0
        MathExpression = 1
        ObjRefExpression = 2
        Table = 3
    End Enum

    ''' <summary>
    ''' Flag combinations are allowed, for example Greek Or Italic = 6; None (0) cannot be tested
    ''' with HasFlag.
    ''' </summary>
    <Flags()>
    Public Enum FontContextEnum
        None = 0
        [Default] = 1
        Greek = 2
        Italic = 4
    End Enum

    Public Enum FunctionArgSpecialTypeEnum
        None = 0
        TablesOnly = 1
        TableColumnsIncluded = 2
        TableColumnsOnly = 3
        KeyWords = 4
        ObjectReference = 5
        ObjectProperty = 6
        ContextualKeyWords = 7
    End Enum

    Friend Enum FunctionTypeEnum
        Primative = 0
        GeneralValue = 1
        Subexpression = 2
        DefinedByExpression = 3
        Custom = 4
    End Enum

End Namespace

Namespace MathExpressions

    Public Interface IMathExpressionSystem
        Property AutoEvaluate() As Boolean
        ReadOnly Property GlobalExpressionSystem() As ExpressionSystem
        ReadOnly Property IsGlobal() As Boolean
        Function GetSymbolDefinition(ByVal symbol As String) As SymbolDefinition
        Function HasSymbol(ByVal symbol As String) As Boolean
    End Interface

    Public Interface IMathExpression
        Inherits IExpression

        Event Parsed As EventHandler

        ReadOnly Property Ascent() As Single
        ReadOnly Property AssignedSymbol() As String
        ReadOnly Property Descent() As Single
        ''' <summary>
        ''' Shadows hides IExpression.ExpressionSystem for callers holding an IMathExpression, who
        ''' get the narrower IMathExpressionSystem type. A class implementing this interface has to
        ''' implement both members.
        ''' </summary>
        Shadows ReadOnly Property ExpressionSystem() As IMathExpressionSystem
        ReadOnly Property FontFamily() As FontFamily
        ReadOnly Property FontSize() As Single
        ReadOnly Property Handle() As Long
        ReadOnly Property HasReqeustForValue() As Boolean
        ReadOnly Property Height() As Single
        ReadOnly Property IsEvaluating() As Boolean
        ReadOnly Property Size() As SizeF
        ReadOnly Property SpellCheckCharRanges() As CharacterRange()
        ReadOnly Property Width() As Single
        Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal color As Color)
        Sub Layout(ByVal g As Graphics)
        Sub SetExpressionSystem(ByVal xs As ExpressionSystem, ByVal memberType As ExpressionSystemMemberTypeEnum)
    End Interface

    Public Enum IterationTypeEnum
        Array = 0
        Product = 1
        Sum = 2
        Index = 3
    End Enum

    ''' <summary>
    ''' Descriptors combine bitwise, for example Assignment Or PrefixComment = 9, and each is tested
    ''' by its own bit.
    ''' </summary>
    <Flags()>
    Public Enum MathExpressionDescriptorEnum
        None = 0
        Assignment = 1
        [Function] = 2
        RequestForValue = 4
        PrefixComment = 8
        SuffixComment = 16
    End Enum

    ''' <summary>
    ''' Values are compared numerically, so their order is what matters; the gap at 8 leaves room
    ''' for a new level between TimesDivide and TimesImplied.
    ''' </summary>
    Public Enum OperatorPrecendenceEnum
        None = 0
        ''' <summary>
        ''' Semicolon and Comma share 1, so they compare equal and ToString on the value 1 cannot
        ''' tell them apart.
        ''' </summary>
        Semicolon = 1
        Comma = 1
        Logical = 2
        Compare = 3
        Plus = 4
        Minus = 5
        Colon = 6
        TimesDivide = 7
        TimesImplied = 9
        PowerOf = 10
        SubScript = 11
    End Enum

    ''' <summary>
    ''' The numbers skip 5 and 15 and jump to 100 for Angle through Subscript, so the values cannot
    ''' be used as contiguous array indices or walked as a range.
    ''' </summary>
    Public Enum OperatorTypeEnum
        None = 0
        Assign = 1
        Equals = 2
        Plus = 3
        Minus = 4
        Times = 6
        TimesImplied = 7
        DividedBy = 8
        PowerOf = 9
        GreaterThan = 10
        GreaterThanOrEqual = 11
        LessThan = 12
        LessThanOrEqual = 13
        Comma = 14
        NotEqual = 16
        RequestForValue = 17
        Semicolon = 18
        Colon = 19
        [And] = 20
        [Or] = 21
        EqualsApprox = 22
        Angle = 100
        Cross = 101
        Dot = 102
        ElementOf = 103
        Subscript = 104
    End Enum

    Public Enum ParenTypeEnum
        Parenthesis = 0
        Bracket = 1
        Bar = 2
        Curly = 3
    End Enum

    ''' <summary>
    ''' Auto is -1, so Default, not Auto, is what an unset field (0) holds.
    ''' </summary>
    Public Enum RenderTextModeEnum
        Auto = -1
        [Default] = 0
        IgnoreSpecialChars = 1
        AsMathExpression = 2
    End Enum

    Public Enum SeriesAdapterTypeEnum
        None = 0
        Vectors = 1
        TableColumns = 2
        TableCells = 3
        Expressions = 4
        CustomGrid = 5
    End Enum

    Public Enum SubexpressionTypeEnum
        None = 0
        Array = 1
        Atom = 2
        Compound = 3
        [Function] = 4
        [Operator] = 5
        Parenthetical = 6
    End Enum

    Public Enum SuggestionTypeEnum
        [Function] = 0
        [Operator] = 1
        [Property] = 2
        Symbol = 3
        Units = 4
        KeyWords = 5
    End Enum

    ''' <summary>
    ''' Table (8) is declared after NotEvaluable (7), so [Enum].GetValues, which sorts by value,
    ''' yields NotEvaluable before Table.
    ''' </summary>
    Public Enum SymbolAssignmentTypeEnum
        None = 0
        Constant = 1
        IConstant = 2
        MathExpression = 3
        FunctionalExpression = 4
        ObjectReference = 5
        ObjectProperty = 6
        Table = 8
        NotEvaluable = 7
    End Enum

    ''' <summary>
    ''' Shadows nothing in scope, but clashes by name with Charting.ValueTypeEnum; None is 0, so an
    ''' unset value reads as None.
    ''' </summary>
    Public Enum ValueTypeEnum
        None = 0
        Number = 1
        Text = 2
        [Boolean] = 3
        Array = 4
        [Date] = 5
    End Enum

End Namespace

Namespace MathExpressions

    ''' <summary>
    ''' Visible, Hide and PreProcessMessage match members of Windows Forms Control, so a Control
    ''' subclass already supplies them; only UpdatePosition needs its own code.
    ''' </summary>
    Public Interface ISuggestionControl
        Property Visible() As Boolean
        Sub Hide()
        ''' <summary>
        ''' Takes the Windows message ByRef and returns True when the message was handled, matching
        ''' the Control.PreProcessMessage signature.
        ''' </summary>
        Function PreProcessMessage(ByRef m As Message) As Boolean
        Sub UpdatePosition()
    End Interface

    Public Interface ISuggestionListBox
        Inherits ISuggestionControl

        ReadOnly Property SelectedSuggestion() As EditingSuggestion
        Sub Clear()
        Sub SetSuggestions(ByVal suggestions() As EditingSuggestion)
    End Interface

    Public Interface IPreviewPanel
        Inherits ISuggestionControl

        ''' <summary>
        ''' Matches Control.Right, so a panel built on a Control satisfies it without extra code.
        ''' </summary>
        ReadOnly Property Right() As Integer
    End Interface

    Public Interface IFunctionPanel
        Inherits ISuggestionControl

        Event CurrentFunctionChanged As EventHandler
        ReadOnly Property CurrentFunction() As FunctionMetadata
        Sub SetFunction(ByVal args As SuggestionsFoundArgs)
    End Interface

End Namespace

Namespace MathExpressions

    ''' <summary>
    ''' Adds read access to the constant's GeneralValue on top of the assigning-expression contract.
    ''' </summary>
    Public Interface IConstantAssignment
        Inherits IAssigningExpression

        ReadOnly Property Value() As GeneralValue

    End Interface

    Public Interface IDependentOnSymbol
        Inherits IExpressionSystemMember

        Sub NotifySymbolAssignmentTypeChanged(ByVal sd As SymbolDefinition)
        Sub NotifySymbolEvaluationChanged(ByVal sd As SymbolDefinition, ByVal e As EventArgs)

    End Interface

    ''' <summary>
    ''' Anything laid out on a baseline inside an expression: atoms, subexpressions and values.
    ''' </summary>
    Public Interface IGraphical
        ReadOnly Property Ascent() As Single
        ReadOnly Property Descent() As Single
        ReadOnly Property ExponentLevel() As Integer
        ReadOnly Property Height() As Single
        ReadOnly Property ParentExpression() As IExpression
        ReadOnly Property Size() As SizeF
        ReadOnly Property Width() As Single
        Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
        Sub Measure(ByVal g As Graphics)
    End Interface

End Namespace

Namespace PropertyEditor

    Public Enum BindingTypeEnum
        None = 0
        [Single] = 1
        Multiple = 2
    End Enum

    Public Delegate Sub ButtonClickEventHandler(ByVal sender As Object, ByVal e As ButtonClickArgs)

    Public Delegate Sub ComboBoxButtonClickEventHandler(ByVal sender As Object, ByVal e As ComboBoxButtonClickArgs)

    Public Delegate Sub ItemsChangingEventHandler(ByVal sender As Object, ByVal e As ItemsChangingEventArgs)

End Namespace

''' <summary>
''' Through Angle and the local/global transforms the box can stand rotated; Left, Right, Top and
''' Bottom are read-only and come from X, Y, Width and Height.
''' </summary>
Public Interface IBox
    Inherits IRaisesObjectChangedEvent

    Property Angle() As Double
    ReadOnly Property Bottom() As Double
    ReadOnly Property Diagonal() As Double
    Property Height() As Double
    ReadOnly Property Left() As Double
    ReadOnly Property Location() As Vector2d
    ReadOnly Property Right() As Double
    ReadOnly Property Top() As Double
    Property Width() As Double
    Property X() As Double
    Property Y() As Double
    Function Clone() As IBox
    Function GetBottomLeft() As Vector2d
    Function GetBottomRight() As Vector2d
    Function GetPoints(ByVal closed As Boolean) As Vector2d()
    Function GetTopLeft() As Vector2d
    Function GetTopRight() As Vector2d
    ''' <summary>
    ''' TransformToLocal and TransformToGlobal go in opposite directions between the box's own frame
    ''' and the global frame.
    ''' </summary>
    Function TransformToLocal(ByVal point As Vector2d) As Vector2d
    Function TransformToGlobal(ByVal localPoint As Vector2d) As Vector2d
End Interface

Public Interface IBoundingBox
    ReadOnly Property BoundingBox() As BoundingBox
End Interface

''' <summary>
''' Exposes cancellation two ways: the IsCanceled property and the CheckIfCanceled function, plus
''' calls to begin, end and restart monitoring.
''' </summary>
Public Interface ICancelMonitor
    ReadOnly Property IsCanceled() As Boolean
    Sub BeginMonitoring()
    Function CheckIfCanceled() As Boolean
    Sub EndMonitoring()
    Sub Restart()
End Interface

Public Interface IHelpProvider
    Sub Search(ByVal args As HelpSearchArgs)
End Interface

Public Interface IImpliedNegative
    ReadOnly Property ImpliedNegative() As Boolean
End Interface

Public Interface IRaisesObjectChangedEvent
    Event Changed As ObjectChangedEventHandler
End Interface

Public Interface IRaisesStatusEvents
    Event Closed As EventHandler
    Event FlushAllTransactors As EventHandler
    Event StatusChanged As StatusEventHandler
End Interface

''' <summary>
''' Overload resolution under Option Strict On picks the overload from its arguments.
''' StartProgress("Loading") binds to the overload without a maximum, while StartProgress("Loading",
''' 10.0) binds to the one with a maximum, because Double does not convert implicitly to the
''' buttonText String.
''' </summary>
Public Interface IStatusMonitor
    Event ButtonClick As EventHandler
    Sub EndProgress()
    Sub HandleStatusEvent(ByVal e As StatusEventArgs)
    ''' <summary>
    ''' Increase() adds the default 1.0, Increase(2) adds 2, and Increase("Step") binds to the
    ''' caption overload below and still adds 1.0.
    ''' </summary>
    Sub Increase(Optional ByVal increment As Double = 1.0)
    Sub Increase(ByVal captionText As String, Optional ByVal increment As Double = 1.0)
    Sub SetProgress(ByVal value As Double)
    Sub SetProgress(ByVal value As Double, ByVal captionText As String)
    Sub StartProgress(ByVal captionText As String, ByVal progressBarMaxValue As Double, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing)
    Sub StartProgress(ByVal captionText As String, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing)
End Interface

Public Interface IUnitsProvider
    Function GetUnits(ByVal unitsDescriptor As Integer) As Units
End Interface

Public Interface IValidation
    Property CausesValidation() As Boolean
    Event Validating As ValidatingEventHandler
    Event Validated As ValidatingEventHandler
    Event NotValidated As ValidatingEventHandler
End Interface

Public Enum IntersectionResult
    None = 0
    Point = 1
    Overlap = 2
End Enum

Public Delegate Sub ListChangedEventHandler(ByVal sender As Object, ByVal e As ListChangedEventArgs)

''' <summary>
''' Its members differ from System.ComponentModel.ListChangedType (AddItems and RemoveItems instead
''' of ItemAdded and ItemDeleted), so values must not be cast between the two.
''' </summary>
Public Enum ListChangedType
    Reset = 0
    AddItems = 1
    ItemChanged = 2
    RemoveItems = 3
    ReplaceItem = 4
    ItemMoved = 5
End Enum

''' <summary>
''' The values run 0 to 10 without gaps from darkest to lightest, so shades can be compared or
''' stepped arithmetically, for example Dark (2) + 1 = MediumDarker (3).
''' </summary>
Public Enum LuminescenceEnum
    Darkest = 0
    Darker = 1
    Dark = 2
    MediumDarker = 3
    MediumDark = 4
    Medium = 5
    MediumLight = 6
    MediumLighter = 7
    Light = 8
    Lighter = 9
    Lightest = 10
End Enum

Public Delegate Sub ObjectChangedEventHandler(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)

Public Enum OnSegmentOptionEnum
    Extend = 0
    IncludingEnds = 1
    ExcludingEnds = 2
End Enum

''' <summary>
''' The absolute responses 0-2 and relative responses 3-5 are in the same order, so for values below
''' 6, Mod 3 gives the kind: RelativeVelocity 4 Mod 3 = 1, the same as AbsoluteVelocity.
''' </summary>
Public Enum SDOFResponseTypeEnum
    AbsoluteAcceleration = 0
    AbsoluteVelocity = 1
    AbsoluteDisplacement = 2
    RelativeAcceleration = 3
    RelativeVelocity = 4
    RelativeDisplacement = 5
    Force = 6
End Enum

Public Delegate Sub StatusDelegate(ByVal ss As IStatusMonitor, ByVal args As Object)

Public Delegate Sub StatusDialogDelegate(ByVal ss As StatusDialog, ByVal args As Object)

Public Delegate Sub StatusDialogDoubleDelegate(ByVal ss As StatusDoubleDialog, ByVal args As Object)

Public Delegate Sub StatusEventHandler(ByVal sender As Object, ByVal e As StatusEventArgs)

''' <summary>
''' Apart from Caption, each value has a matching IStatusMonitor member, so a StatusEventArgs can
''' name which of those calls HandleStatusEvent is relaying.
''' </summary>
Public Enum StatusEventType
    None = 0
    StartProgress = 1
    Increase = 2
    Caption = 3
    SetProgress = 4
    EndProgress = 5
    ButtonClick = 6
End Enum

Public Enum StatusMessageTypeEnum
    None = 0
    [Error] = 1
    Exclamation = 2
    Information = 3
End Enum

Public Delegate Sub TextChangeEventHandler(ByVal sender As Object, ByVal e As TextChangeEventArgs)

''' <summary>
''' Both (3) equals Maximum Or Minimum (1 Or 2), so bit tests work even though the enum has no Flags
''' attribute.
''' </summary>
Public Enum UseRangeEnum
    None = 0
    Maximum = 1
    Minimum = 2
    Both = 3
End Enum

Public Delegate Sub ValidatingEventHandler(ByVal sender As Object, ByVal e As ValidatingEventArgs)

Public Enum VerticalAlignmentEnum
    Top = 0
    Center = 1
    Bottom = 2
End Enum

''' <summary>
''' Values are standard Win32 window-message identifiers, held as unsigned to match their UINT type;
''' several names share a value, so ToString on those values can return either name.
''' </summary>
Public Enum WM_MessageEnum As UInteger
    ActivateApp = 28
    [Char] = 258
    Close = 16
    DeadChar = 259
    Destroy = 2
    DrawItem = 43
    Enable = 10
    EraseBkgnd = 20
    GetFont = 49
    GetText = 13
    GetTextLength = 14
    KeyDown = 256
    ''' <summary>
    ''' KeyFirst shares 256 with KeyDown and KeyLast shares 265 with UniChar; together they bound
    ''' the keyboard message range.
    ''' </summary>
    KeyFirst = 256
    KeyLast = 265
    KeyUp = 257
    KillFocus = 8
    LeftButtonDown = 513
    LeftButtonUp = 514
    LeftButtonDoubleClick = 515
    MeasureItem = 44
    MiddleButtonDown = 519
    MiddleButtonUp = 520
    MiddleButtonDoubleClick = 521
    ''' <summary>
    ''' MouseFirst shares 512 with MouseMove; 512 to 526 (MouseLast) bounds the client-area mouse
    ''' messages.
    ''' </summary>
    MouseFirst = 512
    MouseHover = 673
    MouseLast = 526
    MouseLeave = 675
    MouseMove = 512
    MouseWheel = 522
    Move = 3
    NCMouseMove = 160
    NCLButtonDown = 161
    NCLButtonUp = 162
    NCLButtonDblClk = 163
    NCRButtonDown = 164
    NCRButtonUp = 165
    NCRButtonDblClk = 166
    NCMButtonDown = 167
    NCMButtonUp = 168
    NCMButtonDblClk = 169
    NCPaint = 133
    Paint = 15
    Print = 791
    PrintClient = 792
    QueryDragIcon = 55
    Quit = 18
    Reflect = 8192
    RightButtonDown = 516
    RightButtonUp = 517
    RightButtonDoubleClick = 518
    SetCursor = 32
    SetFocus = 7
    SetRedraw = 11
    SetText = 12
    ShowWindow = 24
    Size = 5
    SysChar = 262
    SysColorChange = 21
    SysDeadChar = 263
    SysKeyDown = 260
    SysKeyUp = 261
    ''' <summary>
    ''' UniChar is 265, the same value as KeyLast.
    ''' </summary>
    UniChar = 265
    Unicode_NoChar = 65535
    ''' <summary>
    ''' User (1024) is the start of the Win32 range set aside for application-defined messages.
    ''' </summary>
    User = 1024
    WindowPosChanged = 71
    WinIniChange = 26
End Enum

Namespace SpellCheck

    ''' <summary>
    ''' Invoked with the check's SpellCheckArgs, so results come back through that argument rather
    ''' than through a return value.
    ''' </summary>
    Public Delegate Sub SpellCheckCallback(ByVal args As SpellChecker.SpellCheckArgs)

End Namespace
