' Subexpression is the abstract node of a parsed math expression tree, holding both layout
' geometry and shared helpers for walking the tree and resolving references. Rendering runs in
' three passes that subclasses supply: Measure fills size and ascent, Layout stores each node's
' baseline anchor relative to its parent, and Draw adds that anchor to the absolute anchor it
' receives. The shared helpers walk the tree by SubexpressionType and downcast to the concrete
' subclass; one collects the symbols a subtree uses and another flattens array operands. The three
' TryResolve functions turn a node into a table column, an object reference or a table, either by
' a literal name or by evaluating the node to text that names one, and record text dependencies on
' the names they follow.
Imports System.Drawing
Imports MainClassLibrary.MathExpressions
Namespace MathExpressions
'''<summary>
'''Base class for all subexpression types.
'''</summary>
Public MustInherit Class Subexpression
    Implements IGraphical

    ''' <summary>
    ''' Measured width and height, filled by Measure in each subclass; Height and Width below read
    ''' and write its parts.
    ''' </summary>
    Protected lSize As SizeF
    ''' <summary>
    ''' Distance from the top of the box down to the baseline; Descent is what remains of Height
    ''' below it.
    ''' </summary>
    Protected lAscent As Single
    Protected lExponentLevel As Integer
    ''' <summary>
    ''' Owning expression, set once by the constructor; the resolve functions reach the expression
    ''' system through it.
    ''' </summary>
    Protected lParentExpression As MathExpression
    ''' <summary>
    ''' Baseline-left point of this node in its parent's coordinates, set by Layout; Draw and
    ''' DrawBoundingBox add it to the anchor they receive.
    ''' </summary>
    Protected lRelativeAnchor As PointF

    Public ReadOnly Property ParentExpression As MathExpression
        Get
            Return Me.lParentExpression
        End Get
    End Property
    ''' <summary>
    ''' Private implementation of the interface member, returning the same owner typed as
    ''' IExpression so the public property can keep the stronger MathExpression type.
    ''' </summary>
    Private ReadOnly Property ParentExpression2 As IExpression Implements IGraphical.ParentExpression
        Get
            Return Me.lParentExpression
        End Get
    End Property

    Public Property Ascent As Single Implements IGraphical.Ascent
        Get
            Return Me.lAscent
        End Get
        Friend Set(value As Single)
            Me.lAscent = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable so a subclass can pass the level on to what it contains, as SubexpressionAtom
    ''' does with its atom.
    ''' </summary>
    Friend Overridable Property ExponentLevel As Integer Implements IGraphical.ExponentLevel
        Get
            Return Me.lExponentLevel
        End Get
        Set(value As Integer)
            Me.lExponentLevel = value
        End Set
    End Property
    Friend ReadOnly Property RelativeAnchor As PointF
        Get
            Return Me.lRelativeAnchor
        End Get
    End Property
    ''' <summary>
    ''' Derived, not stored, so it stays in step with Height and Ascent; for Height 20 and Ascent 14
    ''' it is 6.
    ''' </summary>
    Public ReadOnly Property Descent As Single Implements IGraphical.Descent
        Get
            Return Me.Height - Me.Ascent
        End Get
    End Property

    ''' <summary>
    ''' Must run after Measure, because placement uses the measured sizes; it records the node's
    ''' anchor relative to its parent.
    ''' </summary>
    Friend MustOverride Sub Layout(g As Graphics, cursorPosition As PointF)
    ''' <summary>
    ''' Outlines the node's box; the top-left corner is the baseline anchor moved up by Ascent, and
    ''' coordinates and size are rounded to whole pixels by CInt. A pen is created and disposed here
    ''' only when the caller passes none; a pen the caller passes is left for the caller to dispose.
    ''' </summary>
    Protected Shared Sub DrawBoundingBox(sx As Subexpression, g As Graphics, anchor As PointF, Optional pen As Pen = Nothing)
        Dim outerAnchor As New PointF(anchor.X + sx.lRelativeAnchor.X,
                                      anchor.Y + sx.lRelativeAnchor.Y - sx.Ascent)
        Dim ownsPen As Boolean = pen Is Nothing
        If ownsPen Then
            pen = New Pen(Brushes.Gray, 0)
        End If
        g.DrawRectangle(pen, New Rectangle(CInt(outerAnchor.X), CInt(outerAnchor.Y), CInt(sx.Width), CInt(sx.Height)))
        If ownsPen Then
            pen.Dispose()
        End If
    End Sub

    Public MustOverride ReadOnly Property SubexpressionType As SubexpressionTypeEnum
    ''' <summary>
    ''' Walks the subtree depth first and adds every symbol or units name its atoms carry, plus the
    ''' names of functions defined by an expression. An atom whose name matches excludeSymbol is
    ''' skipped, but a function name is added even when it matches. Node types not handled in the
    ''' Select, such as operators, add nothing.
    ''' </summary>
    Friend Shared Sub FindSymbolsInvoked(ByVal sx As Subexpression, ByRef symbols As UniqueList(Of String),
                                         Optional ByVal excludeSymbol As SymbolDefinition = Nothing)
        Dim sxp As SubexpressionParenthetical
        Dim sxFromSxp As Subexpression
        Dim symbolAtom As Atom
        Dim sxa As SubexpressionAtom
        Dim sxCompound As SubexpressionCompound
        Dim af As AtomFunction
        Dim sxf As SubexpressionFunction

        Select Case sx.SubexpressionType
            ' Arrays are parentheticals too, so both are walked through their children with one
            ' loop.
            Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
                sxp = DirectCast(sx, SubexpressionParenthetical)
                For Each sxFromSxp In sxp
                    FindSymbolsInvoked(sxFromSxp, symbols, excludeSymbol)
                Next
            Case SubexpressionTypeEnum.Atom
                sxa = DirectCast(sx, SubexpressionAtom)
                symbolAtom = sxa.Atom
                ' Only symbol and units atoms name something here; numbers, text and other atoms
                ' are ignored.
                If symbolAtom.AtomType = AtomTypeEnum.Symbol OrElse symbolAtom.AtomType = AtomTypeEnum.Units Then
                    If excludeSymbol Is Nothing OrElse excludeSymbol.Symbol <> symbolAtom.Symbol Then
                        symbols.Add(symbolAtom.Symbol)
                    End If
                End If
            Case SubexpressionTypeEnum.Compound
                sxCompound = DirectCast(sx, SubexpressionCompound)
                ' A compound is a base with an optional exponent and an optional denominator; each
                ' part that is present is searched.
                FindSymbolsInvoked(sxCompound.BaseExpression, symbols, excludeSymbol)
                If sxCompound.ExponentExpression IsNot Nothing Then
                    FindSymbolsInvoked(sxCompound.ExponentExpression, symbols, excludeSymbol)
                End If
                If sxCompound.DenominatorExpression IsNot Nothing Then
                    FindSymbolsInvoked(sxCompound.DenominatorExpression, symbols, excludeSymbol)
                End If
            Case SubexpressionTypeEnum.Function
                sxf = DirectCast(sx, SubexpressionFunction)
                ' The base of a function node is expected to hold an AtomFunction; DirectCast
                ' throws InvalidCastException if it does not.
                af = DirectCast(sxf.BaseExpression.Atom, AtomFunction)
                ' Built-in functions add nothing; only a function defined by an expression counts
                ' as a symbol used.
                If af.IsDefinedByExpression Then
                    symbols.Add(sxf.BaseExpression.Atom.Symbol)
                End If
                For Each sxFromSxp In sxf.ParentheticalExpression
                    FindSymbolsInvoked(sxFromSxp, symbols, excludeSymbol)
                Next
                If sxf.ExponentExpression IsNot Nothing Then
                    FindSymbolsInvoked(sxf.ExponentExpression, symbols, excludeSymbol)
                End If
                If sxf.DenominatorExpression IsNot Nothing Then
                    FindSymbolsInvoked(sxf.DenominatorExpression, symbols, excludeSymbol)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Flattens each argument in order into sxs, so an array argument contributes its elements
    ''' rather than itself.
    ''' </summary>
    Friend Shared Sub GetSubExpressionArray(sxfArgs As ReadOnlyList(Of SubexpressionOperand), ByRef sxs As List(Of SubexpressionOperand))
        Dim sx As SubexpressionOperand
        For Each sx In sxfArgs
            GetSubExpressionArray(sx, sxs)
        Next
        Return
    End Sub
    ''' <summary>
    ''' Appends sx to sxs, or, when sx is a SubexpressionArray or a subclass of it, appends its
    ''' elements instead, recursing into any that are arrays. For a 2 by 2 array the four cells are
    ''' appended in the order the array enumerates them; a plain operand is appended as one item.
    ''' </summary>
    Public Shared Sub GetSubExpressionArray(sx As SubexpressionOperand, ByRef sxs As List(Of SubexpressionOperand))
        Dim sxa As SubexpressionArray
        Dim sxAItem As SubexpressionOperand
        If GetType(SubexpressionArray).IsAssignableFrom(sx.GetType) Then
            sxa = DirectCast(sx, SubexpressionArray)
            For Each sxAItem In sxa
                GetSubExpressionArray(sxAItem, sxs)
            Next
        Else
            sxs.Add(sx, False)
        End If
        Return
    End Sub

    ''' <summary>
    ''' The owner is fixed here; no member of this class changes it afterwards.
    ''' </summary>
    Friend Sub New(mx As MathExpression)
        Me.lParentExpression = mx
    End Sub
    Protected Friend Overridable Function Polish(ByRef transformedSubexpression As Subexpression) As Boolean
    End Function
    ''' <summary>
    ''' Resolves sx to a column of tbl. A symbol or text atom names the column directly; a compound,
    ''' function or parenthetical is evaluated and must yield non-blank text, which is then used as
    ''' the column name. Returns False with errorMessage set on any failure, and sets retCol only on
    ''' success. reparseOnEval is only ever set to True here, never cleared, so the caller supplies
    ''' its starting value; it stays unset for a non-symbol atom, blank text or an unsupported node
    ''' type.
    ''' </summary>
    Public Shared Function TryResolveColumnRef(sx As Subexpression, tbl As Table,
                                               ByRef retCol As Table.Column, ByRef reparseOnEval As Boolean,
                                               ByRef errorMessage As String) As Boolean
        Dim atomType As AtomTypeEnum
        Dim symbol As String
        Dim sxa As SubexpressionAtom
        Select Case sx.SubexpressionType
            Case SubexpressionTypeEnum.Atom
                sxa = DirectCast(sx, SubexpressionAtom)
                atomType = sxa.Atom.AtomType
                symbol = sxa.Atom.Symbol
                ' Any other atom type, such as a number, cannot name a column.
                If atomType <> AtomTypeEnum.Symbol AndAlso _
                    atomType <> AtomTypeEnum.Text Then
                    If symbol = "" Then
                        errorMessage = "Invalid column symbol: (blank)"
                    Else
                        errorMessage = "Invalid column symbol: '" & symbol & "'"
                    End If
                    Return False
                End If
            Case SubexpressionTypeEnum.Compound, SubexpressionTypeEnum.Function, SubexpressionTypeEnum.Parenthetical
                Const errMsgInit As String = "Could not find table: "
                Dim sxOperand As SubexpressionOperand = DirectCast(sx, SubexpressionOperand)
                Dim refValue As New GeneralValue
                Dim eMsg As String = ""
                ' Evaluation runs now, so the column chosen follows the current values in the
                ' expression.
                If Not sxOperand.Evaluate(refValue, eMsg) Then
                    errorMessage = errMsgInit & eMsg
                    reparseOnEval = True
                    Return False
                ElseIf refValue.ValueType <> ValueTypeEnum.Text Then
                    errorMessage = errMsgInit & "expression evaluates to a non-text value."
                    reparseOnEval = True
                    Return False
                ElseIf refValue.Text = "" Then
                    errorMessage = errMsgInit & "expression evaluates to blank text."
                    Return False
                End If
                symbol = refValue.Text
            Case Else
                errorMessage = "Expression could not be resolved to a column reference."
                Return False
        End Select

        ' Both the direct and the evaluated paths arrive here with symbol holding the candidate
        ' column name.
        If Not tbl.IsColumnSymbol(symbol) Then
            errorMessage = "Column '" & symbol & "' not found."
            reparseOnEval = True
            Return False
        End If
        retCol = tbl.Columns(symbol)
        Return True
    End Function
    ''' <summary>
    ''' Resolves sx to the ObjRefExpression that defines an object. A symbol atom is either defined
    ''' as an object reference or must evaluate to text naming one; a text atom names one directly;
    ''' a compound, function or parenthetical must evaluate to such text. When a name is reached
    ''' through text, a DependencySymbolAsText is created on the owning expression for the
    ''' definition of that name, also on several failure paths where the name is not an object.
    ''' retObjRefExpression is set only when True is returned.
    ''' </summary>
    Public Shared Function TryResolveObjRef(sx As Subexpression,
                                            ByRef retObjRefExpression As ObjRefExpression,
                                            ByRef errorMessage As String) As Boolean
        ' Checked first because every later path reads the owner's expression system.
        If sx.lParentExpression.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
            errorMessage = "No expression system."
            Return False
        End If
        Dim symbold As SymbolDefinition = Nothing
        Dim dependencyAdded As Boolean
        Dim xs As IExpressionSystem = sx.ParentExpression.ExpressionSystem
        Select Case sx.SubexpressionType
            Case SubexpressionTypeEnum.Atom
                Dim sxat As SubexpressionAtom = DirectCast(sx, SubexpressionAtom)
                Select Case sxat.Atom.AtomType
                    Case AtomTypeEnum.Symbol
                        ' Unlike TryResolveTableRef, a symbol atom without a definition fails here
                        ' instead of falling back to a lookup by name.
                        symbold = DirectCast(sxat.Atom, AtomSymbol).SymbolDef
                        If symbold Is Nothing Then
                            errorMessage = "Symbol '" & sxat.Atom.Symbol & "' is not defined."
                            Return False
                        End If
                        ' A symbol defined directly as an object reference needs no indirection,
                        ' and dependencyAdded stays False, so no text dependency is recorded.
                        If symbold.AssignmentType = SymbolAssignmentTypeEnum.ObjectReference Then
                            'OK
                        ElseIf Not symbold.Evaluate Then
                            errorMessage = "Symbol '" & symbold.Symbol & "' does not refer to an object " &
                                           "and could not be evaluated: " &
                                           symbold.ValidationLog
                            Return False
                        ElseIf symbold.Value.ValueType <> ValueTypeEnum.Text Then
                            errorMessage = "Symbol '" & symbold.Symbol & "' does not refer to an object " &
                                           "and has a non-text value."
                            Return False
                        ElseIf symbold.Value.Text = "" Then
                            errorMessage = "Symbol '" & symbold.Symbol & "' refers to blank text."
                            Return False
                        ElseIf Not xs.HasSymbol(symbold.Value.Text) Then
                            Dim mx As MathExpression = sx.lParentExpression
                            If mx.ExpressionSystem IsNot Nothing Then
                                ' The dependency is registered on the definition returned for the
                                ' missing name, so the owner is linked to that name even though it
                                ' is not an object now.
                                MathExpression.DependencySymbolAsText.CreateNew(mx, mx.ExpressionSystem.GetSymbolDefinition(symbold.Value.Text))
                            End If
                            errorMessage = "Symbol '" & symbold.Symbol &
                                "' refers to a text value '" & symbold.Value.Text &
                                "' that is not the name of an object."
                            Return False
                        Else
                            ' Follows the text to the named definition, which must itself be an
                            ' object reference.
                            symbold = xs.GetSymbolDefinition(symbold.Value.Text)
                            If symbold.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
                                MathExpression.DependencySymbolAsText.CreateNew(sx.lParentExpression, symbold)
                                If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                                    errorMessage = "Symbol '" & sxat.Atom.Symbol &
                                        "' does not refer to an object; its text value '" & symbold.Symbol &
                                        "' is not defined: " & symbold.ValidationLog & "."
                                Else
                                    errorMessage = "Symbol '" & sxat.Atom.Symbol &
                                        "' does not refer to an object; its text value '" & symbold.Symbol &
                                        "' does not refer  to an object; it refers to a(n) " &
                                        symbold.AssignmentType.ToString & "."
                                End If
                                Return False
                            End If
                            dependencyAdded = True
                        End If
                    ' A text atom is the object name itself, so no evaluation is needed.
                    Case AtomTypeEnum.Text
                        If xs.HasSymbol(sxat.Atom.Symbol) Then
                            symbold = xs.GetSymbolDefinition(sxat.Atom.Symbol)
                        Else
                            Dim mx As MathExpression = sx.lParentExpression
                            If mx.ExpressionSystem IsNot Nothing Then
                                symbold = mx.ExpressionSystem.GetSymbolDefinition(sxat.Atom.Symbol)
                                MathExpression.DependencySymbolAsText.CreateNew(mx, symbold)
                            End If
                            errorMessage = "Symbol '" & sxat.Atom.Symbol & "' not found."
                            Return False
                        End If

                        ' Both atom paths reaching here hold a definition for the name; anything
                        ' not defined as an object reference fails after the dependency is
                        ' recorded.
                        If symbold.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
                            MathExpression.DependencySymbolAsText.CreateNew(sx.lParentExpression, symbold)
                            If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                                errorMessage = "Symbol '" &
                                    symbold.Symbol & "' is not defined: " & symbold.ValidationLog & "."
                            Else
                                errorMessage = "Symbol '" & symbold.Symbol &
                                    "' does not refer  to an object; it refers to a(n) " &
                                    symbold.AssignmentType.ToString & "."
                            End If
                            Return False
                        End If
                        dependencyAdded = True
                    Case Else
                        errorMessage = "Invalid argument for object name '" & sxat.Atom.Symbol & "'."
                        Return False
                End Select
            Case SubexpressionTypeEnum.Compound, SubexpressionTypeEnum.Function, SubexpressionTypeEnum.Parenthetical
                Const errMsgInit As String = "Could not resolve object reference: "
                Dim sxOperand As SubexpressionOperand = DirectCast(sx, SubexpressionOperand)
                Dim refValue As New GeneralValue
                Dim eMsg As String = ""
                ' The evaluated value must be non-blank text naming a symbol in the expression
                ' system.
                If Not sxOperand.Evaluate(refValue, eMsg) Then
                    errorMessage = errMsgInit & eMsg
                    Return False
                ElseIf refValue.ValueType <> ValueTypeEnum.Text Then
                    errorMessage = errMsgInit & "expression evaluates to a non-text value."
                    Return False
                ElseIf refValue.Text = "" Then
                    errorMessage = errMsgInit & "expression evaluates to blank text."
                    Return False
                ElseIf Not xs.HasSymbol(refValue.Text) Then
                    Dim mx As MathExpression = sx.lParentExpression
                    If mx.ExpressionSystem IsNot Nothing Then
                        symbold = mx.ExpressionSystem.GetSymbolDefinition(refValue.Text)
                        MathExpression.DependencySymbolAsText.CreateNew(mx, symbold)
                    End If
                    errorMessage = errMsgInit & "expression evaluates to a text value '" & refValue.Text &
                               "' that is not the name of an object."
                    Return False
                Else
                    symbold = xs.GetSymbolDefinition(refValue.Text)
                    If symbold.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then
                        MathExpression.DependencySymbolAsText.CreateNew(sx.lParentExpression, symbold)
                        If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                            errorMessage = errMsgInit & "symbol '" & symbold.Symbol &
                                "' is not defined: " & symbold.ValidationLog & "."
                        Else
                            errorMessage = errMsgInit & "symbol '" & symbold.Symbol &
                                "' does not refer  to an object; it refers to a(n) " &
                                symbold.AssignmentType.ToString & "."
                        End If
                        Return False
                    End If
                    dependencyAdded = True
                End If
            Case Else
                errorMessage = "Expression could not be resolved to an object reference."
                Return False
        End Select

        ' Every path that reaches here has confirmed symbold is an object reference, which the
        ' cast of AssigningExpression below relies on.
        If dependencyAdded Then
            MathExpression.DependencySymbolAsText.CreateNew(sx.lParentExpression, symbold)
        End If
        retObjRefExpression = DirectCast(symbold.AssigningExpression, ObjRefExpression)
        Return True
    End Function
    ''' <summary>
    ''' Uses the owner's expression system; the overload below takes one explicitly.
    ''' </summary>
    Public Shared Function TryResolveTableRef(sx As Subexpression, ByRef retTable As Table,
                                              ByRef reparseOnEval As Boolean,
                                              ByRef errorMessage As String) As Boolean
        Return TryResolveTableRef(sx, sx.ParentExpression.ExpressionSystem, retTable, reparseOnEval, errorMessage)
    End Function
    ''' <summary>
    ''' Resolves sx to a Table in xs, by the same paths as TryResolveObjRef but for tables: a symbol
    ''' defined as a table, a symbol whose value is text naming a table, a literal name, or an
    ''' evaluated expression whose text names a table. Unlike the object version, no dependency is
    ''' recorded on failure; only a successful lookup through text records one. reparseOnEval is
    ''' only set to True and stays unset for blank text and unsupported node types.
    ''' </summary>
    Friend Shared Function TryResolveTableRef(sx As Subexpression, xs As IExpressionSystem, ByRef retTable As Table,
                                              ByRef reparseOnEval As Boolean,
                                              ByRef errorMessage As String) As Boolean
        ' The owner's membership is checked even when xs is passed in.
        If sx.lParentExpression.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
            errorMessage = "No expression system."
            reparseOnEval = True
            Return False
        End If
        Dim symbold As SymbolDefinition = Nothing
        Dim dependencyAdded As Boolean
        Dim tableAtom As Atom
        Dim symbol As String
        Select Case sx.SubexpressionType
            Case SubexpressionTypeEnum.Atom
                tableAtom = DirectCast(sx, SubexpressionAtom).Atom
                symbol = tableAtom.Symbol
                ' Only a symbol atom with a definition goes through the direct-or-indirect checks;
                ' a text atom, or a symbol atom without a definition, is looked up by its own name
                ' in the else branch.
                If tableAtom.AtomType = AtomTypeEnum.Symbol AndAlso
                    DirectCast(tableAtom, AtomSymbol).SymbolDef IsNot Nothing Then
                    symbold = DirectCast(tableAtom, AtomSymbol).SymbolDef
                    ' A symbol defined directly as a table needs no dependency record, so
                    ' dependencyAdded stays False.
                    If symbold.AssignmentType = SymbolAssignmentTypeEnum.Table Then
                        'OK
                    ElseIf Not symbold.Evaluate Then
                        errorMessage = "Symbol '" & symbold.Symbol &
                                       "' is supposed to refer to a table but could not be evaluated: " &
                                       symbold.ValidationLog
                        reparseOnEval = True
                        Return False
                    ElseIf symbold.Value.ValueType <> ValueTypeEnum.Text Then
                        errorMessage = "Symbol '" & symbold.Symbol & "' does not refer to a table " &
                                       "and has a non-text value."
                        reparseOnEval = True
                        Return False
                    ElseIf symbold.Value.Text = "" Then
                        errorMessage = "Symbol '" & symbold.Symbol & "' refers to blank text."
                        Return False
                    ElseIf Not xs.HasSymbol(symbold.Value.Text) Then
                        errorMessage = "Symbol '" & symbold.Symbol &
                            "' refers to a text value '" & symbold.Value.Text &
                            "' that is not the name of a table."
                        reparseOnEval = True
                        Return False
                    Else
                        symbold = xs.GetSymbolDefinition(symbold.Value.Text)
                        If symbold.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
                            If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                                errorMessage = "Symbol '" & symbol &
                                    "' does not refer to a table; its text value '" & symbold.Symbol &
                                    "' is not defined: " & symbold.ValidationLog & "."
                                reparseOnEval = True
                            Else
                                errorMessage = "Symbol '" & symbol &
                                    "' does not refer to a table; its text value '" & symbold.Symbol &
                                    "' does not refer  to a table; it refers to a(n) " &
                                    symbold.AssignmentType.ToString & "."
                                reparseOnEval = True
                            End If
                            Return False
                        End If
                        dependencyAdded = True
                    End If
                Else
                    ' A literal name must exist in xs and be defined as a table; this path records
                    ' no text dependency.
                    If xs.HasSymbol(symbol) Then
                        symbold = xs.GetSymbolDefinition(symbol)
                    Else
                        errorMessage = "Symbol '" & symbol & "' not found."
                        reparseOnEval = True
                        Return False
                    End If
                    If symbold.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
                        If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                            errorMessage = "Symbol '" &
                                symbold.Symbol & "' is not defined: " & symbold.ValidationLog & "."
                        Else
                            errorMessage = "Symbol '" & symbold.Symbol &
                                "' does not refer to a table; it refers to a(n) " &
                                symbold.AssignmentType.ToString & "."
                        End If
                        reparseOnEval = True
                        Return False
                    End If
                End If
            Case SubexpressionTypeEnum.Compound, SubexpressionTypeEnum.Function, SubexpressionTypeEnum.Parenthetical
                Const errMsgInit As String = "Could not resolve table reference: "
                Dim sxOperand As SubexpressionOperand = DirectCast(sx, SubexpressionOperand)
                Dim refValue As New GeneralValue
                Dim eMsg As String = ""
                ' Evaluation happens now, so the table chosen follows the current value of the
                ' expression.
                If Not sxOperand.Evaluate(refValue, eMsg) Then
                    errorMessage = errMsgInit & eMsg
                    reparseOnEval = True
                    Return False
                ElseIf refValue.ValueType <> ValueTypeEnum.Text Then
                    errorMessage = errMsgInit & "expression evaluates to a non-text value."
                    reparseOnEval = True
                    Return False
                ElseIf refValue.Text = "" Then
                    errorMessage = errMsgInit & "expression evaluates to blank text."
                    Return False
                ElseIf Not xs.HasSymbol(refValue.Text) Then
                    errorMessage = errMsgInit & "expression evaluates to a text value '" & refValue.Text &
                               "' that is not the name of a table."
                    reparseOnEval = True
                    Return False
                Else
                    symbold = xs.GetSymbolDefinition(refValue.Text)
                    If symbold.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
                        If symbold.AssignmentType = SymbolAssignmentTypeEnum.None Then
                            errorMessage = errMsgInit & "symbol '" & symbold.Symbol &
                                "' is not defined: " & symbold.ValidationLog & "."
                            reparseOnEval = True
                        Else
                            errorMessage = errMsgInit & "symbol '" & symbold.Symbol &
                                "' does not refer to a table; it refers to a(n) " &
                                symbold.AssignmentType.ToString & "."
                            reparseOnEval = True
                        End If
                        Return False
                    End If
                    dependencyAdded = True
                End If
            Case Else
                errorMessage = "Expression could not be resolved to a table reference."
                Return False
        End Select

        ' Set only when the table was reached through a text value, tying the owner to the name it
        ' followed.
        If dependencyAdded Then
            MathExpression.DependencySymbolAsText.CreateNew(sx.lParentExpression, symbold)
        End If
        ' Every successful path has confirmed the definition is a Table assignment, which this
        ' cast relies on.
        retTable = DirectCast(symbold.AssigningExpression, Table)
        ' Static tables are passed to TableStatic.Load before being returned to the caller.
        If retTable.IsStatic Then
            MathExpressions.TableStatic.Load(DirectCast(retTable, TableStatic))
        End If
        Return True
    End Function

    Friend MustOverride Sub Draw(g As Graphics, anchor As PointF, pen As Pen) Implements IGraphical.Draw
    Friend MustOverride Sub Measure(g As Graphics) Implements IGraphical.Measure
    ''' <summary>
    ''' Height and Width each write one part of lSize, so setting one leaves the other unchanged.
    ''' </summary>
    Friend Property Height As Single Implements IGraphical.Height
        Get
            Return Me.lSize.Height
        End Get
        Set(value As Single)
            Me.lSize.Height = value
        End Set
    End Property
    Friend Property Size As SizeF Implements IGraphical.Size
        Get
            Return Me.lSize
        End Get
        Set(value As SizeF)
            Me.lSize = value
        End Set
    End Property
    Friend Property Width As Single Implements IGraphical.Width
        Get
            Return Me.lSize.Width
        End Get
        Set(value As Single)
            Me.lSize.Width = value
        End Set
    End Property
    Protected Friend MustOverride Sub Clear()
    Public MustOverride Function CloneForEval() As Subexpression
End Class

End Namespace
