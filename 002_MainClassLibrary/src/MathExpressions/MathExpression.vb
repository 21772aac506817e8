Imports MainClassLibrary.Arithmetic
Imports MainClassLibrary.Collections
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace MathExpressions

	''' <summary>This class represents a mathematical expression.</summary>
	''' <remarks></remarks>
	Partial Public Class MathExpression
		Implements IExpression, IMathExpression, IAssigningExpression, IDependentOnSymbol

		''' <summary>Represents any word or character within the expression in which the user can place
		''' the editing cursor during user editing mode.  If the cursor is within the word or character
		''' range, the corresponding member of the atoms list is the accompanying Atom.  This class 
		''' is used internally to discern suggestions to present to the user while edit, during user
		''' editing mode.</summary>
		Protected Class AtomWordCharRange
			''' <summary>Represents the index of the function argument of which this word or character
			''' range is a part.</summary>
			Public argIndex As Integer
			''' <summary>Represents the <see cref="Atom" /> at this location.</summary>
			Public atom As Atom
			''' <summary>Represents a reference to a function metadata of which the current atom range
			''' is an input argument.</summary>
			Public funcInfo As FuncInfo
			''' <summary>Holds a reference to a preceding atom or null.</summary>
			Public previousAtom As Atom
			''' <summary>Represents the length of the word or character range corresponding to <see cref="Atom" />
			''' at <see cref="wordStart" />.</summary>
			Public wordLength As Integer
			''' <summary>Represents the index of the first character of the word or character range corresponding
			''' to <see cref="Atom" />.</summary>
			Public wordStart As Integer

			''' <summary>Creates a new instance of this type as specified.</summary>
			''' <param name="atom">Refers to an <see cref="Atom" /> at the specified location.</param>
			''' <param name="previousAtom">Refers to the preceding atom or null.</param>
			''' <param name="wordStart">Represents the index of the first character of the word or character range corresponding
			''' to <see cref="Atom" />.</param>
			''' <param name="wordLength">Represents the length of the word or character range corresponding to <see cref="Atom" />
			''' at <see cref="wordStart" />.</param>
			''' <param name="funcInfo">Represents a reference to a function metadata of which the current atom range
			''' is an input argument.</param>
			''' <param name="argIndex">Represents the index of the function argument of which this word or character
			''' range is a part.</param>
			''' <remarks></remarks>
			Public Sub New(atom As Atom, previousAtom As Atom, wordStart As Integer, wordLength As Integer, funcInfo As FuncInfo, argIndex As Integer)
				Me.atom = atom
				Me.previousAtom = previousAtom
				Me.wordLength = wordLength
				Me.wordStart = wordStart
				Me.funcInfo = funcInfo
				Me.argIndex = argIndex
			End Sub

			''' <summary>Overrides the default implementation because it is helpful for debugging.</summary>
			''' <returns></returns>
			Public Overrides Function ToString() As String
				Return "atom: " & Me.atom.ToString & ", word start/length: " & Me.wordStart.ToString & "/" & Me.wordLength.ToString &
					", argIndex: " & Me.argIndex.ToString
			End Function
		End Class

		''' <summary>Represents a specific type of dependency (dependee/depender) relationship in which
		''' the depender is dependent on the evaluation of an object reference expression.</summary>
		''' <remarks></remarks>
		Public Class DependencyFunctionObjProp
			Inherits Dependency

			''' <summary>Holds references to the dependee <see cref="ObjRefExpression">expressions</see>.</summary>
			Private objRefs As New List(Of ObjRefExpression)

			Private Sub New(ownerExpression As MathExpression)
				MyBase.New(ownerExpression)
			End Sub

			''' <summary>Creates a new instance of this type as specified (if it does not already exist).</summary>
			''' <param name="ownerExpression">Represents the depender expression of this dependency.</param>
			''' <param name="objRef">Represents the dependee <see cref="ObjRefExpression">expression</see>.</param>
			''' <remarks></remarks>
			Public Overloads Shared Sub AddOrCreateNew(ownerExpression As MathExpression, objRef As ObjRefExpression)
				Dim dof As DependencyFunctionObjProp
				' Only one dependency per object reference is kept. A repeat request signals
				' OnRecreated and returns without subscribing again, so one evaluation change does
				' not invalidate the owner twice.
				For Each d As Dependency In ownerExpression.lDependencies
					If GetType(DependencyFunctionObjProp).IsAssignableFrom(d.GetType) Then
						dof = DirectCast(d, DependencyFunctionObjProp)
						If dof.objRefs.Contains(objRef) Then
							dof.OnRecreated()
							Exit Sub
						End If
					End If
				Next
				' The constructor registers the new dependency with the owner. From this
				' subscription on, the object reference's EvaluationChanged event invalidates the
				' owner until disposal.
				dof = New DependencyFunctionObjProp(ownerExpression)
				dof.objRefs.Add(objRef)
				AddHandler objRef.EvaluationChanged, AddressOf dof.objRef_EvaluationChanged
			End Sub

			''' <summary>Overrides the default dispose method for this dependency.
			''' Removes the dependee/depender relationship.</summary>
			''' <remarks></remarks>
			Protected Overrides Sub DisposeInternal()
				' Only the event handlers are detached; the objRefs list keeps its entries.
				For Each ox As ObjRefExpression In objRefs
					RemoveHandler ox.EvaluationChanged, AddressOf objRef_EvaluationChanged
				Next
			End Sub

			''' <summary>Abstract member of base class implemented to represent the underlying dependency type.</summary>
			''' <value></value>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Overrides ReadOnly Property DependencyType() As DependencyTypeEnum
				Get
					Return DependencyTypeEnum.FunctionObjProp
				End Get
			End Property

			''' <summary>Responds to the evaluation change event for the object reference by taking the appropriate
			''' action to invalidate the depender expression's evaluation and renders any dependers outdated.</summary>
			''' <param name="sender"></param>
			''' <param name="e"></param>
			''' <remarks></remarks>
			Private Sub objRef_EvaluationChanged(sender As Object, e As EventArgs)
				Me.OwnerExpression.NotifyDependencyInvalidated(Me)
			End Sub
		End Class

		''' <summary>This object encapsulates the atoms list for a <see cref="MathExpression" />.</summary>
		''' <remarks></remarks>
		Partial Friend Class AtomList
			Implements System.Collections.Generic.IEnumerable(Of Atom)

			''' <summary>Holds a list of atoms that are symbols in the expression.</summary>
			Private lAtomSymbolsInvoked As New List(Of Atom)
			''' <summary>Holds a list of atoms in the expression.</summary>
			Private list As New List(Of Atom)
			''' <summary>Holds references to all left bracket '[' atoms.</summary>
			Private lOpenBrackets As New List(Of Integer)
			''' <summary>Holds references to all left parenthesis '(' atoms.</summary>
			Private lOpenParens As New List(Of Integer)
			''' <summary>Holds symbol definitions associated with all symbol atoms in the expression.</summary>
			Private lSymbolsInvoked As New List(Of SymbolDefinition)

			''' <summary>Creates a new instance of this type.</summary>
			''' <param name="fp">Represents the owner <see cref="IExpression">parser</see> of the atoms list.</param>
			''' <remarks></remarks>
			Public Sub New(fp As IExpression)
				' The owner must be a MathExpression; DirectCast throws for any other IExpression
				' implementation.
				Me.lMathExpression = DirectCast(fp, MathExpression)
			End Sub

			Public ReadOnly Property AtomSymbolsInvoked() As ReadOnlyList(Of Atom)
				Get
					Return Me.lAtomSymbolsInvoked.ReadOnlyList
				End Get
			End Property

			Public ReadOnly Property Count() As Integer
				Get
					Return Me.list.Count
				End Get
			End Property

			Default Public ReadOnly Property Item(index As Integer) As Atom
				Get
					Return Me.list(index)
				End Get
			End Property

			''' <summary>Holds a reference to the parent expression of the atoms list.</summary>
			Private lMathExpression As MathExpression
			Public ReadOnly Property MathExpression() As MathExpression
				Get
					Return Me.lMathExpression
				End Get
			End Property

			Public ReadOnly Property OpenBracketCount() As Integer
				Get
					Return Me.lOpenBrackets.Count
				End Get
			End Property

			Public ReadOnly Property OpenParenCount() As Integer
				Get
					Return Me.lOpenParens.Count
				End Get
			End Property

			''' <summary>Represents a reference to a list of all symbol definitions assigned to symbol atoms.</summary>
			Public ReadOnly Property SymbolsInvoked() As ReadOnlyList(Of SymbolDefinition)
				Get
					Return Me.lSymbolsInvoked.ReadOnlyList
				End Get
			End Property

			''' <summary>Adds the specified symbol definition to the list of invoked symbol definitions within the 
			''' associated expression symbol dependencies.</summary>
			''' <param name="aLst">Represents the current atoms list of the expression.</param>
			''' <param name="atomInvoked">Represents the base atom corresponding to the atom definition.</param>
			''' <param name="sd">Represents the reference to the symbol definition.</param>
			''' <param name="mx">Represents the owner <see cref="MathExpression">expression</see> of the atoms list.</param>
			''' <param name="prevInvokedSymbols">Represents the list of symbol definitions previously invoked.</param>
			''' <param name="reparseReqd"></param>
			''' <remarks></remarks>
			Private Shared Sub AddSymbolDefInvoked(aLst As AtomList, atomInvoked As Atom,
			 sd As SymbolDefinition, mx As MathExpression, prevInvokedSymbols As List(Of SymbolDefinition), ByRef reparseReqd As Boolean)
				Dim sPrevAssignmentType As SymbolAssignmentTypeEnum
				' Each definition is recorded once, and a repeated symbol keeps the atom of its
				' first occurrence. Dependency registration and the reparse checks only happen for
				' persistent members of an expression system.
				If Not aLst.lSymbolsInvoked.Contains(sd) Then
					aLst.lSymbolsInvoked.Add(sd)
					aLst.lAtomSymbolsInvoked.Add(atomInvoked)
					If mx.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
						' The assignment type is captured before the expression is registered as a
						' dependent of the symbol. A change caused by that registration is then
						' detected below and forces a reparse.
						sPrevAssignmentType = sd.AssignmentType
						prevInvokedSymbols.Add(sd)
						SymbolDefinition.AddDependentExpression(sd, mx)
						' A reparse is needed when the atom type no longer matches what
						' CloseSymbolAtom would choose for this definition. That is the case for a
						' symbol atom whose definition is functional or not evaluable, and for a
						' units atom whose definition can be evaluated.
						If atomInvoked.AtomType = AtomTypeEnum.Symbol AndAlso (sd.AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression OrElse
					 sd.AssignmentType = SymbolAssignmentTypeEnum.NotEvaluable) OrElse
					 atomInvoked.AtomType = AtomTypeEnum.Units AndAlso sd.AssignmentType <> SymbolAssignmentTypeEnum.NotEvaluable Then
							reparseReqd = True
						End If
						If sd.AssignmentType <> sPrevAssignmentType Then reparseReqd = True
					End If
				End If
			End Sub

			''' <summary>Determines whether a <see cref="AtomTypeEnum.RightBracket">right bracket</see> can be added to the atoms list.</summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function AllowRightBracket() As Boolean
				' Both lists hold the atom indexes of unclosed openers, so a right bracket is
				' allowed only when the innermost unclosed opener is a bracket. After "[(", the
				' last paren index 1 is greater than the last bracket index 0, so "]" is refused
				' until ")" closes the paren.
				If 0 < Me.lOpenBrackets.Count Then
					Return (0 = Me.lOpenParens.Count OrElse Me.lOpenParens.Last < Me.lOpenBrackets.Last)
				Else
					Return False
				End If
			End Function

			''' <summary>Determines whether a <see cref="AtomTypeEnum.RightParen">right parenthesis</see> can be added to the atoms list.</summary>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Function AllowRightParen() As Boolean
				' This mirrors AllowRightBracket: after "([", the last bracket index 1 is greater
				' than the last paren index 0, so ")" is refused until "]" closes the bracket.
				If 0 < Me.lOpenParens.Count Then
					Return (0 = Me.lOpenBrackets.Count OrElse Me.lOpenBrackets.Last < Me.lOpenParens.Last)
				Else
					Return False
				End If
			End Function

			''' <summary>Clears all the members of the underlying list of symbols from the list of atoms.</summary>
			''' <remarks></remarks>
			Public Sub Clear()
				Me.list.Clear()
				Me.lAtomSymbolsInvoked.Clear()
				Me.lSymbolsInvoked.Clear()
				Me.lOpenBrackets.Clear()
				Me.lOpenParens.Clear()
			End Sub

			''' <summary>Finds the all the symbol definitions assigned by symbol atoms within the expression.</summary>
			''' <remarks>The locally defined function arguments and symbols are not considered to be 
			''' dependents and must be expunged before this method is invoked.  This is accomplished
			''' outside this method because, if the locally defined function arguments were not expunged
			''' before invocation, the symbols contained in the a special argument list would 
			''' be blocked from being added as symbol dependencies.</remarks>
			Friend Sub FindSymbolsInvoked(ignoreAtoms As List(Of Atom), prevInvokedSymbols As List(Of SymbolDefinition), ByRef reparseReqd As Boolean)
				Dim colSym As AtomOperatorColon 'Holds the possible colon operator between two symbols.
				Dim i As Integer 'Holds the index of the current atom.
				Dim noSym As Boolean 'Flag indicating whether a symbol was found.
				Dim sd As SymbolDefinition 'Holds a reference to a symbol definition.
				Dim sdR As SymbolDefinition ' Holds possible second symbol definition of a colon operator.
				Dim symbolName As String 'Holds the name of a symbol from the atoms list.
				Dim symsInvokedSub As List(Of SymbolDefinition) 'Holds array of those symbols potentially invoked by a colon operator.
				Dim wasReparse As Boolean 'Holds the prevailing state of reparseReqd.

				With Me.lMathExpression
					' Without an owner expression system no symbol can be resolved, so the invoked
					' lists stay empty and reparseReqd is left as it came in.
					If .lExpressionSystem Is Nothing Then Exit Sub
					' The incoming request is saved and the flag reset, so that only conditions
					' found in this pass set it.
					wasReparse = reparseReqd
					reparseReqd = False
					symsInvokedSub = Nothing
					For Each currentAtom As Atom In Me.list
						' A colon range needs an atom on each side, so a colon in the first or
						' last position is never treated as a column range. The index i is kept in
						' step with the For Each position and is incremented on every path.
						If 0 < i AndAlso i < Me.list.Count - 1 AndAlso
					 currentAtom.AtomType = AtomTypeEnum.Operator AndAlso
					 DirectCast(currentAtom, AtomOperator).OperatorType = OperatorTypeEnum.Colon Then
							colSym = DirectCast(currentAtom, AtomOperatorColon)
							If colSym.TableContext IsNot Nothing Then
								If Me.list(i - 1).AtomType = AtomTypeEnum.Symbol AndAlso
						   Me.list(i + 1).AtomType = AtomTypeEnum.Symbol AndAlso
						   GetColonOperatorSymbolDefs(Me.list(i - 1), colSym, Me.list(i + 1), symsInvokedSub) Then
									' The colon atom, not a column symbol atom, is recorded as the
									' invoking atom for every column definition in the range.
									For Each sdR In symsInvokedSub
										AddSymbolDefInvoked(Me, currentAtom, sdR, Me.lMathExpression, prevInvokedSymbols, reparseReqd)
									Next
								End If
							End If
						ElseIf Not ignoreAtoms.Contains(currentAtom) Then
							noSym = False
							symbolName = currentAtom.Symbol
							' A trailing '!' is not part of the lookup name: "x!" is resolved as
							' "x".
							If symbolName.EndsWith("!") Then symbolName = symbolName.Substring(0, symbolName.Length - 1)
							' Function argument definitions shadow expression system symbols of
							' the same name and are never added as dependencies.
							If .functionArgSymbolDefinitions.ContainsKey(symbolName) Then
								sd = .functionArgSymbolDefinitions(symbolName)
							Else
								If .ExpressionSystem IsNot Nothing Then
									If currentAtom.AtomType = AtomTypeEnum.Function OrElse currentAtom.AtomType = AtomTypeEnum.Symbol OrElse
								  currentAtom.AtomType = AtomTypeEnum.Units Then
										' noSym is taken before GetSymbolDefinition is called.
										' GetSymbolDefinition runs even when HasSymbol is False
										' and its result is dereferenced, so it must return a
										' definition for unknown names as well. A table definition
										' returned for a name the system did not hold also forces
										' a reparse.
										noSym = Not .lExpressionSystem.HasSymbol(symbolName)
										sd = .lExpressionSystem.GetSymbolDefinition(symbolName)
										If currentAtom.AtomType = AtomTypeEnum.Symbol AndAlso (sd.AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression OrElse
									  sd.AssignmentType = SymbolAssignmentTypeEnum.NotEvaluable) OrElse
									  currentAtom.AtomType = AtomTypeEnum.Units AndAlso sd.AssignmentType <> SymbolAssignmentTypeEnum.NotEvaluable OrElse
									  noSym AndAlso sd.AssignmentType = SymbolAssignmentTypeEnum.Table Then
											reparseReqd = True
										End If
										AddSymbolDefInvoked(Me, currentAtom, sd, Me.lMathExpression, prevInvokedSymbols, reparseReqd)
									Else
										sd = Nothing
									End If
								Else
									sd = Nothing
								End If
							End If
							' Only symbol atoms carry the resolved definition. Function and units
							' atoms are resolved for dependencies but keep no reference.
							If currentAtom.AtomType = AtomTypeEnum.Symbol Then DirectCast(currentAtom, AtomSymbol).SymbolDef = sd
						End If
						i += 1
					Next
					' If the caller entered with reparseReqd already set and this pass finds
					' another reason to reparse, the flag is returned cleared, so two consecutive
					' passes that both want a reparse request it only once. A pass that finds no
					' reason also returns False, even when it entered as True.
					If reparseReqd And wasReparse Then reparseReqd = False
				End With
			End Sub

			''' <summary>Represents a comparison method for the colon (for use with tables).</summary>
			''' <param name="aSym1">Represents an atom to be compared.</param>
			''' <param name="oa">A colon operator atom.</param>
			''' <param name="aSym2">Represents a second atom to be compared.</param>
			''' <param name="retSyms">Represents a list of symbol definitions to be returned to the caller.</param>
			''' <returns>Returns a boolean value indicating the result.</returns>
			Private Shared Function GetColonOperatorSymbolDefs(aSym1 As Atom, oa As AtomOperatorColon,
			 aSym2 As Atom, ByRef retSyms As List(Of SymbolDefinition)) As Boolean
				Dim dv(,) As GeneralValue 'Holds a reference to a two-dimensional array containing cells.
				Dim c As Table.Column 'Holds a reference to a table column object.
				Dim colIndexF As Integer 'Holds the first column index.
				Dim colIndexL As Integer 'Holds the last column index.
				Dim colIndex As Integer 'Holds the current column index.
				Dim colyStep As Integer 'Holds the step value between the columns.
				Dim tx As Table 'Holds a reference to the table context.

				With oa
					tx = .TableContext
					' Both endpoints must be column symbols of the table in context; otherwise the
					' colon is not a column range and nothing is added.
					If Not tx.IsColumnSymbol(aSym1.Symbol) OrElse Not tx.IsColumnSymbol(aSym2.Symbol) Then Return False
					colIndexF = tx.Columns(aSym1.Symbol).Index
					colIndexL = tx.Columns(aSym2.Symbol).Index
					colyStep = 1
					' The range may run in either direction. For columns at indexes 5 and 2, the
					' loop steps down through 5, 4, 3 and 2.
					If colIndexF > colIndexL Then colyStep = -1
					ReDim dv(0, Math.Abs(colIndexL - colIndexF))
					If retSyms Is Nothing Then retSyms = New List(Of SymbolDefinition)
					For colIndex = colIndexF To colIndexL Step colyStep
						' Only columns strictly between the endpoints are collected, because the
						' endpoints are symbol atoms of their own. For endpoints at indexes 2 and
						' 5, the definitions of columns 3 and 4 are added; adjacent columns add
						' nothing.
						If colIndex <> colIndexF AndAlso colIndex <> colIndexL Then
							c = tx.Columns(colIndex)
							If c.SymbolDef IsNot Nothing AndAlso Not retSyms.Contains(c.SymbolDef) Then
								retSyms.Add(DirectCast(c.SymbolDef, SymbolDefinition))
							End If
						End If
					Next
					' retSyms is not cleared here, so the count includes definitions already in
					' the list the caller passed in.
					Return (retSyms.Count > 0)
				End With
			End Function

			''' <summary>When a symbol is moved from the visible atoms list to the function arguments list, the symbol becomes
			''' local to the expression and is no longer a symbol dependent for evaluation purposes.  The local symbols
			''' list overrides the original symbol and the local symbol value is a constant expression.  Typically called by interior expressions
			''' to move a visible symbol to the list of local symbols that override the expression system-level symbols.</summary>
			''' <param name="sdLocal">A symbol definition.</param>
			Friend Sub MakeSymbolLocal(sdLocal As SymbolDefinition)
				Dim currentAtom As Atom 'Holds a reference to an atom.
				Dim sd As SymbolDefinition 'Holds a reference to a symbol definition.

				With Me.lMathExpression
					' Only persistent members register symbol dependencies, so other members have
					' nothing to undo.
					If .lExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then Exit Sub
					For i = 0 To Me.list.Count - 1
						currentAtom = Me.list(i)
						If currentAtom.AtomType = AtomTypeEnum.Symbol OrElse currentAtom.AtomType = AtomTypeEnum.Units OrElse currentAtom.AtomType = AtomTypeEnum.Function Then
							' Names already overridden by a function argument definition are left
							' alone. Only atoms still bound to the expression system symbol are
							' rebound.
							If currentAtom.Symbol = sdLocal.Symbol AndAlso Not .functionArgSymbolDefinitions.ContainsKey(currentAtom.Symbol) Then
								'Use the effective symbol definition in the owner expression system.
								sd = .lExpressionSystem.GetSymbolDefinition(currentAtom.Symbol)
								'Find the atom in the associated atoms list:
								If Me.lSymbolsInvoked.Contains(sd) Then
									'Remove the atom from the symbol dependencies:
									Me.lSymbolsInvoked.Remove(sd)
									' The atom is removed together with its definition to keep the
									' two invoked lists parallel.
									Me.lAtomSymbolsInvoked.Remove(currentAtom)
									'Remove the dependent expression from the symbol:
									SymbolDefinition.RemoveDependentExpression(sd, Me.lMathExpression)
								End If
								' Function and units atoms with the local name are replaced by
								' symbol atoms, because only a symbol atom can hold the local
								' definition.
								If currentAtom.AtomType <> AtomTypeEnum.Symbol Then
									currentAtom = New AtomSymbol(Me.lMathExpression, currentAtom.Symbol)
									' The tree is searched for the old atom that is still in the
									' list, so the tree must be updated before the list slot is
									' overwritten. Otherwise the tree and the list would refer to
									' different atoms.
									AtomList.ReplaceAtomRecursive(Me.list(i), currentAtom, Me.lMathExpression.subexpressionMain)
									Me.list(i) = currentAtom
								End If
								DirectCast(currentAtom, AtomSymbol).SymbolDef = sdLocal
							End If
						End If
					Next
				End With
			End Sub

			''' <summary>Replaces one atom reference with another, recursively from the base 
			''' subexpression.  This is typically done when a symbol atom in the atoms list
			''' changes from a generic symbol to a symbol that has an assigned value to be displayed as text,
			''' typically following invocation of the <see cref="MakeSymbolLocal" />
			''' method.</summary>
			''' <param name="oldAtom">Represents the old atom.</param>
			''' <param name="newAtom">Represents the new atom.</param>
			''' <param name="sx">Represents the base subexpression to be searched recursively.</param>
			''' <returns></returns>
			''' <remarks></remarks>
			Private Shared Function ReplaceAtomRecursive(oldAtom As Atom, newAtom As Atom, sx As Subexpression) As Boolean
				Dim afn As AtomFunction 'Holds a possible function atom.
				Dim s As Subexpression 'Holds an extracted subexpression from the list if any.
				Dim sxp As SubexpressionParenthetical
				Dim sxc As SubexpressionCompound
				Dim sxa As SubexpressionAtom
				Dim sxf As SubexpressionFunction

				' The search stops at the first replacement, so an atom appearing in several
				' places is replaced only once per call.
				Select Case sx.SubexpressionType 'What kind of underlying expression is it?
					Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
						'Check if any compound expression has a function with an atom reference to be replaced:
						sxp = DirectCast(sx, SubexpressionParenthetical)
						For i = 0 To sxp.SubexpressionCount - 1
							s = sxp(i)
							' A function subexpression whose function atom is the old atom is
							' replaced as a whole by a plain atom subexpression, and its argument
							' list is dropped from the tree.
							If s.SubexpressionType = SubexpressionTypeEnum.Function Then
								sxf = DirectCast(s, SubexpressionFunction)
								afn = DirectCast(sxf.BaseExpression.Atom, AtomFunction)
								If afn Is oldAtom Then
									s = New SubexpressionAtom(s.ParentExpression, newAtom)
									sxp(i) = s
									Return True
								Else
									If ReplaceAtomRecursive(oldAtom, newAtom, sxf.ParentheticalExpression) Then Return True
								End If
							Else
								If ReplaceAtomRecursive(oldAtom, newAtom, s) Then Return True
							End If
						Next
					Case SubexpressionTypeEnum.Atom
						sxa = DirectCast(sx, SubexpressionAtom)
						Dim foundAtom As Atom = sxa.Atom
						If foundAtom Is oldAtom Then
							sxa.Atom = newAtom
							Return True
						End If
					Case SubexpressionTypeEnum.Compound
						sxc = DirectCast(sx, SubexpressionCompound)
						If ReplaceAtomRecursive(oldAtom, newAtom, sxc.BaseExpression) Then Return True
						If sxc.ExponentExpression IsNot Nothing AndAlso ReplaceAtomRecursive(oldAtom, newAtom, sxc.ExponentExpression) Then Return True
						If sxc.DenominatorExpression IsNot Nothing AndAlso ReplaceAtomRecursive(oldAtom, newAtom, sxc.DenominatorExpression) Then Return True
					' Function subexpressions are only reached through the parenthetical case
					' above; one passed in directly throws.
					Case SubexpressionTypeEnum.Function
						Throw New Exception("not expected")
				End Select
				Return False
			End Function

			''' <summary>Retrieves the atom corresponding to the provided symbol definition.</summary>
			''' <param name="sd">Represents a reference to the desired symbol definition.</param>
			''' <returns>Returns the desired atom if present in the associated list of invoked symbols or null if not found.</returns>
			''' <remarks></remarks>
			Friend Function GetAtomBySymbolDefinition(sd As SymbolDefinition) As Atom
				Dim i As Integer

				With Me
					' lSymbolsInvoked and lAtomSymbolsInvoked are parallel lists: the atom at an
					' index is the one that first invoked the definition at the same index. Both
					' are added together and removed together.
					i = .lSymbolsInvoked.IndexOf(sd)
					If i = -1 Then Return Nothing
					Return .lAtomSymbolsInvoked(i)
				End With
			End Function

			Public Function GetEnumerator() As IEnumerator(Of Atom) Implements IEnumerable(Of Atom).GetEnumerator
				Return Me.list.GetEnumerator
			End Function

			Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
				Return Me.list.GetEnumerator
			End Function

			Public Function Last() As Atom
				Return Me.list.Last
			End Function

			Friend Sub Remove(atomToRemove As Atom)
				Me.list.Remove(atomToRemove)
			End Sub

		End Class

		''' <summary>Represents an abstract object used to track when a given object on
		''' which another, dependent expression relies.  Implementations involve the symbol
		''' as text, table, and constant expression object types.</summary>
		''' <remarks></remarks>
		Public MustInherit Class Dependency

			''' <summary>Flag indicating whether the dependency has been disposed.</summary>
			Private lIsDisposed As Boolean
			Private isDisposing As Boolean

			''' <summary>Represents the depender <see cref="MathExpression">expression</see> of this dependency object.</summary>
			Private lOwnerExpression As MathExpression
			Public ReadOnly Property OwnerExpression() As MathExpression
				Get
					Return Me.lOwnerExpression
				End Get
			End Property

			''' <summary>Abstract property providing the type of the underlying dependency.</summary>
			''' <value></value>
			''' <returns></returns>
			''' <remarks></remarks>
			Public MustOverride ReadOnly Property DependencyType() As DependencyTypeEnum

			''' <summary>Does the work of disposing the contents of the object (dependency) without flagging
			''' status.  To be implemented in the derived class.</summary>
			''' <remarks></remarks>
			Protected MustOverride Sub DisposeInternal()

			''' <summary>Flags the object as disposed and releases the underlying contents of the dependency.</summary>
			''' <remarks></remarks>
			Public Sub Dispose()

				' Dispose can be called more than once. The second check stops re-entry from
				' inside DisposeInternal while the first disposal is still running.
				If Me.lIsDisposed Then Exit Sub
				If isDisposing Then Exit Sub
				isDisposing = True
				Me.DisposeInternal()
				' The disposed flag is set only after DisposeInternal returns.
				Me.lIsDisposed = True
				isDisposing = False

			End Sub

			Public ReadOnly Property IsDisposed() As Boolean
				Get
					Return Me.lIsDisposed
				End Get
			End Property

			''' <summary>Constructor for this class which adds the dependency to the parent expression.</summary>
			''' <param name="ownerExpression">Represents the depender expression.</param>
			''' <remarks></remarks>
			Protected Sub New(ownerExpression As MathExpression)
				' Constructing any dependency registers it with its owner, so the factory methods
				' never add it to the list themselves.
				Me.lOwnerExpression = ownerExpression
				Me.lOwnerExpression.AddDependency(Me)
			End Sub

			''' <summary>Raised by a member of a derived type when the dependee is recreated
			''' in the owner expression.  This typically involves a change 
			''' in the content of the dependee expression but not necessarily.</summary>
			''' <remarks></remarks>
			Protected Sub OnRecreated()
				' Lets the owner react to a dependency that was requested again, instead of a
				' second one being created.
				Me.lOwnerExpression.NotifyDependencyRecreated(Me)
			End Sub
		End Class

		''' <summary>Represents a specific type of dependency (depender/dependee) relationship in which
		''' symbol A is assigned to the value of a constant expression containing symbol B.</summary>
		''' <remarks></remarks>
		Friend Class DependencyConstantExpression
			Inherits Dependency

			''' <summary>Represents the symbol to be assigned the value of the underlying capsule expression.</summary>
			Private assignedSymbol As SymbolDefinition

			Private constX As ConstantExpression
			Private Sub New(mx As MathExpression)
				MyBase.New(mx)
			End Sub

			''' <summary>Creates a new instance of this type as specified.</summary>
			''' <param name="mx">Represents the depender expression.</param>
			''' <param name="assignedSymbol">Represents the symbol definition assigned the underlying capsule expression.</param>
			''' <param name="cx">Represents the capsule expression containing the dependee.</param>
			''' <remarks></remarks>
			Public Overloads Shared Sub CreateNew(mx As MathExpression, assignedSymbol As SymbolDefinition, cx As ConstantExpression)
				Dim dce As DependencyConstantExpression

				dce = New DependencyConstantExpression(mx)
				dce.assignedSymbol = assignedSymbol
				dce.constX = cx
				' The constant expression becomes an assigning expression of the symbol;
				' DisposeInternal removes exactly this pair.
				SymbolDefinition.AddAssigningExpression(dce.assignedSymbol, cx)
			End Sub

			''' <summary>Overrides the default dispose method for this dependency.
			''' Removes the assigning expression/assigned symbol relationship and
			''' dereferences the capsule and symbol objects.</summary>
			''' <remarks></remarks>
			Protected Overrides Sub DisposeInternal()
				SymbolDefinition.RemoveAssigningExpression(Me.assignedSymbol, Me.constX)
				' References are released only after the relationship has been removed, because
				' removal needs both of them.
				Me.assignedSymbol = Nothing
				Me.constX = Nothing
			End Sub


			''' <summary>Abstract property implemented to return the underlying dependency type.</summary>
			''' <value></value>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Overrides ReadOnly Property DependencyType() As DependencyTypeEnum
				Get
					Return DependencyTypeEnum.ConstantExpression
				End Get
			End Property
		End Class

		''' <summary>Represents a specific type of dependency (depender/dependee) relationship in which
		''' the depender is dependent on the value of a symbol dependee.</summary>
		''' <remarks></remarks>
		Public Class DependencySymbolAsText
			Inherits Dependency
			Implements IDependentOnSymbol

			''' <summary>A reference to the underlying dependee <see cref="SymbolDefinition">symbol</see>.</summary>
			Private lSymbol As SymbolDefinition
			Public ReadOnly Property Symbol() As SymbolDefinition
				Get
					Return Me.lSymbol
				End Get
			End Property

			''' <summary>Provides the member status of the depender expression within its expression system.</summary>
			Public ReadOnly Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum Implements IDependentOnSymbol.ExpressionSystemMemberType
				Get
					Return Me.OwnerExpression.ExpressionSystemMemberType
				End Get
			End Property

			''' <summary>Creates a new instance of this type of dependency (if it does not already exist)
			''' as specified.</summary>
			''' <param name="ownerExpression">The depender expression.</param>
			''' <param name="sd">The dependee <see cref="SymbolDefinition">symbol definition</see>.</param>
			''' <remarks>Note that the parent expression (the depender) must have a persistent member
			''' status in an owner expression system before a symbol dependency can be created.
			''' This is because the basic rationale for using symbol dependencies is to have 
			''' values calculated through evaluation, as encountered with persistent expression system 
			''' members.</remarks>
			Public Overloads Shared Sub CreateNew(ownerExpression As MathExpression, sd As SymbolDefinition)
				Dim ds As DependencySymbolAsText
				' No dependency is created for an expression outside an expression system or
				' without persistent member status, so such an expression is not notified when the
				' symbol changes.
				If ownerExpression.ExpressionSystem Is Nothing Then
					Exit Sub
				ElseIf ownerExpression.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
					Exit Sub
				End If
				' A repeat request for the same symbol signals OnRecreated instead of registering
				' with the symbol a second time.
				For Each d As Dependency In ownerExpression.lDependencies
					If GetType(DependencySymbolAsText).IsAssignableFrom(d.GetType) Then
						ds = DirectCast(d, DependencySymbolAsText)
						If ds.Symbol Is sd Then
							ds.OnRecreated()
							Exit Sub
						End If
					End If
				Next
				ds = New DependencySymbolAsText(ownerExpression, sd)
				' The symbol notifies this dependency, which forwards both assignment type and
				' evaluation changes to the owner through NotifyDependencyInvalidated.
				SymbolDefinition.AddDependentExpression(sd, ds)
			End Sub

			Private Sub New(ownerExpression As MathExpression, sd As SymbolDefinition)
				MyBase.New(ownerExpression)
				Me.lSymbol = sd
			End Sub

			''' <summary>Overrides the default dispose method for this dependency.  Removes the
			''' dependee/depender relationship and sets the dependent expression to null.</summary>
			''' <remarks></remarks>
			Protected Overrides Sub DisposeInternal()
				' The symbol reference is dropped after the dependency is unregistered from it.
				SymbolDefinition.RemoveDependentExpression(Me.lSymbol, Me)
				Me.lSymbol = Nothing
			End Sub

			''' <summary>Abstract property implemented to provide the underlying type of dependency.</summary>
			''' <value></value>
			''' <returns></returns>
			''' <remarks></remarks>
			Public Overrides ReadOnly Property DependencyType() As DependencyTypeEnum
				Get
					Return DependencyTypeEnum.SymbolAsText
				End Get
			End Property

			''' <summary>Represents a change in the assignment type of the dependent symbol 
			''' (i.e. dependee)</summary>
			''' <param name="sd">Represents the dependee symbol definition.</param>
			''' <remarks></remarks>
			Private Sub NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
				Me.OwnerExpression.NotifyDependencyInvalidated(Me)
			End Sub


			''' <summary>Represents a change in the evaluation of the dependent symbol
			''' (i.e. the dependee) within the owner expression system.</summary>
			''' <param name="sd">Represents the symbol to be evaluated.</param>
			''' <param name="e">Represents an object containing the arguments passed to the event.</param>
			''' <remarks></remarks>
			Private Sub NotifySymbolEvaluationChanged(sd As SymbolDefinition, e As EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged
				Me.OwnerExpression.NotifyDependencyInvalidated(Me)
			End Sub

			Public Overrides Function ToString() As String
				Return "mx: " & Me.OwnerExpression.ToString & ", depSym: " & Me.lSymbol.ToString
			End Function

		End Class

		''' <summary>Represents the flag text atom displayed after the expression when flagging is enabled.</summary>
		Private atomFlag As AtomText

		''' <summary>Represents the comment preceding the expression.</summary>
		Private atomPrefixComment As AtomText
		''' <summary>Represents the comment following the expression.</summary>
		Private atomSuffixComment As AtomText

		''' <summary>Represents the request for value atom in the expression, if any.</summary>
		Private atomRQV As AtomRequestForValue

		''' <summary>Represents a list of atoms in the expression in the order in which they occur.</summary>
		Friend atoms As New AtomList(Me)

		''' <summary>If the expression is a valid assignment expression, holds the reference to the symbol atom
		''' that holds the name of the assigned symbol.</summary>
		Private lAtomSymbolAssigned As AtomSymbol = Nothing 'Holds the symbol assigned by the expression.

		''' <summary>Represents a list of dependencies in the expression.  Implementations of dependency
		''' types vary in this expression and descendents thereof.</summary>
		Protected lDependencies As New List(Of Dependency)

		''' <summary>Provides a read-only list of the dependencies of this expression.</summary>
		Public ReadOnly Property Dependencies() As ReadOnlyList(Of Dependency)
			Get
				Return Me.lDependencies.ReadOnlyList
			End Get
		End Property

		''' <summary>Provides the number of dependencies of this expression.</summary>
		Public ReadOnly Property DependencyCount() As Integer
			Get
				Return Me.lDependencies.Count
			End Get
		End Property

		''' <summary>Represents the <see cref="MathExpressionDescriptorEnum">expression descriptor</see> 
		''' associated with this expression.</summary>
		Private lExpressionDescriptor As MathExpressionDescriptorEnum = MathExpressionDescriptorEnum.None
		Public ReadOnly Property ExpressionDescriptor() As MathExpressionDescriptorEnum
			Get
				Return Me.lExpressionDescriptor
			End Get
		End Property

		''' <summary>Represents the <see cref="ExpressionSystem">expression system</see> owning this expression.</summary>
		Private lExpressionSystem As IExpressionSystem
		Public ReadOnly Property ExpressionSystem() As IExpressionSystem Implements IExpression.ExpressionSystem
			Get
				Return Me.lExpressionSystem
			End Get
		End Property

		''' <summary>Provides the owner expression system as a math expression system.</summary>
		Public ReadOnly Property ExpressionSystem1() As IMathExpressionSystem Implements IMathExpression.ExpressionSystem
			Get
				Return Me.lExpressionSystem
			End Get
		End Property

		''' <summary>Represents the status of this expression as a member of the parent <see cref="ExpressionSystem">expression system</see>.</summary>
		Private lExpressionSystemMemberType As ExpressionSystemMemberTypeEnum
		Public ReadOnly Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum Implements IExpression.ExpressionSystemMemberType
			Get
				Return Me.lExpressionSystemMemberType
			End Get
		End Property

		'''<summary>Represents a specific interior expression type.</summary>
		Friend ReadOnly Property ExpressionType() As ExpressionTypeEnum Implements IExpression.ExpressionType
			Get
				Return ExpressionTypeEnum.MathExpression
			End Get
		End Property

		''' <summary>Holds a list of symbol definitions used as arguments of a user-defined function 
		''' for which this expression is the basis.</summary>
		Private functionArgSymbols As New List(Of String)

		''' <summary>Represents a list of symbol definitions as arguments of a user-defined function used
		''' as arguments.  These actually represent local symbols, themselves represented by
		''' <see cref="SymbolDefinition" /> objects that do not have any assigned values.</summary>
		Private functionArgSymbolDefinitions As New Dictionary(Of String, SymbolDefinition)

		''' <summary>Represents a value uniquely identifying this expression.</summary>
		Private lHandle As Long
		Public ReadOnly Property Handle() As Long Implements IMathExpression.Handle
			Get
				Return Me.lHandle
			End Get
		End Property

		Private ignoreLayoutRequest As Boolean 'Holds a flag when set to ignore layout requests.
		Friend indexLastValidChar As Integer  'Holds the index of the last valid character.

		''' <summary>Holds the index into the atoms list of the request for value atom.</summary>
		Private indexRQVAtom As Integer

		''' <summary>Represents the string input by the user which can be parsed into the atoms list.</summary>
		Private lInputString As String = "" 'Holds the input string from the user.
		Public Property InputString() As String Implements IExpression.InputString
			Get
				Return Me.lInputString
			End Get
			Set(value As String)
				' Assigning the same text does nothing, so no reparse or evaluation happens.
				If Me.lInputString = value Then Exit Property
				Me.lInputString = value
				Me.Parse()
				' A persistent member in an auto-evaluating system re-evaluates the whole system,
				' not just this expression.
				If Me.ExpressionSystem IsNot Nothing AndAlso Me.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent AndAlso
				 Me.ExpressionSystem.AutoEvaluate Then
					Me.ExpressionSystem.Evaluate()
				End If
			End Set
		End Property

		''' <summary>Represents a flag which, when set, indicates that the expression is circular in its
		''' references to an interior expression or expression system symbol.</summary>
		Private isCircular As Boolean

		''' <summary>Represents a flag which when set indicates that the <see cref="MathExpression.isCircular" /> member
		''' is current.</summary>
		Private isCircularCheckUpdated As Boolean

		''' <summary>Represents a flag, when set, indicating that the expression is evaluated.</summary>
		Protected lIsEvaluated As Boolean
		Public ReadOnly Property IsEvaluated() As Boolean Implements IExpression.IsEvaluated
			Get
				Return Me.lIsEvaluated
			End Get
		End Property

		''' <summary>Flag which when set indicates that the expression is currently in the process of evaluation.</summary>
		Private lIsEvaluating As Boolean
		Public ReadOnly Property IsEvaluating() As Boolean Implements IMathExpression.IsEvaluating
			Get
				Return Me.lIsEvaluating
			End Get
		End Property

		''' <summary>Indicates that the parsed data is currently in a rendering process.</summary>
		''' <remarks>(The parsed data cannot be cleared during rendering.).</remarks>
		Private isLayingout As Boolean

		''' <summary>Indicates that the layout is updated.  Expressions which are invalid
		''' would not get laid out in the normal layout process and are therefore not updated.</summary>
		Private isLayoutUpdated As Boolean

		''' <summary>Indicates that the subexpressions are being 
		''' parsed and that the lists of parsed data should not be cleared from within this process.</summary>
		Private isParsing As Boolean

		''' <summary>Represents a flag signifying whether the parsing of the expression was valid
		''' or not.</summary>
		Private lIsValid As Boolean
		Public ReadOnly Property IsValid() As Boolean Implements IExpression.IsValid
			Get
				Return Me.lIsValid
			End Get
		End Property

		''' <summary>Signifies that the expression's atoms are sorted into a hierarchy tree.</summary>
		Private isValidForEval As Boolean

		''' <summary>Signifies that the expression is valid for dependency lists.  For this
		''' reason, the atoms list and atoms' associated symbol dependencies should be valid.</summary>
		Friend isValidForDepList As Boolean

		''' <summary>Represents the local symbol space within this expression.  This only includes the function 
		''' arguments at present.</summary>
		Friend localSymbols As New List(Of Atom) 'Holds all main expression symbols.

		''' <summary>Flag which when set indicates that the expression should be re-parsed when evaluation is invoked.</summary>
		Private reparseOnEval As Boolean

		''' <summary>Represents the state of the compact array rendering flag.</summary>
		Private lRenderArrayCompact As Boolean
		Public Property RenderArrayCompact() As Boolean Implements IExpression.RenderArrayCompact
			Get
				Return Me.lRenderArrayCompact
			End Get
			Set(value As Boolean)
				If value = Me.lRenderArrayCompact Then Exit Property
				Me.lRenderArrayCompact = value
				' The request for value atom keeps its own render setting and has to be updated
				' separately.
				If atomRQV IsNot Nothing Then atomRQV.value.RenderArrayCompact = value
				InvalidateLayout(Me)
				RaiseEvent RenderModeChanged(Me, New EventArgs)
			End Set
		End Property

		''' <summary>Represents the rendering flag for text value to be displayed as fractions either as simple fractions
		''' or as raised and lowered terms with a fraction line separating the two terms.</summary>
		Private lRenderTextMode As RenderTextModeEnum = RenderTextModeEnum.Auto
		Public Property RenderTextMode() As RenderTextModeEnum Implements IExpression.RenderTextMode
			Get
				Return Me.lRenderTextMode
			End Get
			Set(value As RenderTextModeEnum)
				If Me.lRenderTextMode = value Then Exit Property
				Me.lRenderTextMode = value
				For Each textAtom As Atom In Me.atoms
					' CType between enumerations converts by numeric value, so RenderTextModeEnum
					' and TextRenderer.RenderModeEnum must keep the same values for the same
					' modes.
					If textAtom.AtomType = AtomTypeEnum.Text Then DirectCast(textAtom, AtomText).RenderMode = CType(value, TextRenderer.RenderModeEnum)
				Next
				' Atoms outside the atoms list, namely the request for value and both comments,
				' are updated separately.
				If atomRQV IsNot Nothing Then atomRQV.value.RenderTextMode = CType(value, TextRenderer.RenderModeEnum)
				If atomPrefixComment IsNot Nothing Then atomPrefixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
				If atomSuffixComment IsNot Nothing Then atomSuffixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
				InvalidateLayout(Me)
				RaiseEvent RenderModeChanged(Me, New EventArgs)
			End Set
		End Property

		''' <summary>Represents the sub-expression containing the assignment information.</summary>
		Private subexpressionAssignment As SubexpressionParenthetical 'Holds the assignment of the mexp.

		''' <summary>Gets the symbol assigned by this expression if this is an assignment expression.</summary>
		Public ReadOnly Property AssignedSymbol() As String Implements IMathExpression.AssignedSymbol
			Get
				' An empty string means the expression assigns no symbol.
				If Me.lAtomSymbolAssigned Is Nothing Then Return ""
				Return Me.lAtomSymbolAssigned.Symbol
			End Get
		End Property

		''' <summary>Provides a reference to the symbol assigned by this expression.</summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend ReadOnly Property AtomSymbolAssigned() As AtomSymbol
			Get
				Return Me.lAtomSymbolAssigned
			End Get
		End Property

		''' <summary>Gets the name of the symbol assigned by this expression.</summary>
		Friend ReadOnly Property SymbolAssigned() As String
			Get
				If Me.lAtomSymbolAssigned Is Nothing Then Return ""
				Return Me.lAtomSymbolAssigned.Symbol
			End Get
		End Property

		''' <summary>Gets the symbol definition assigned by this expression.</summary>
		Friend ReadOnly Property SymbolDefAssigned() As SymbolDefinition Implements IExpression.SymbolDefAssigned
			Get
				If Me.lAtomSymbolAssigned Is Nothing Then Return Nothing
				Return Me.lAtomSymbolAssigned.SymbolDef
			End Get
		End Property

		''' <summary>Gets the symbol definitions invoked by this expression.</summary>
		Friend ReadOnly Property SymbolsInvoked() As IEnumerable(Of SymbolDefinition)
			Get
				Return Me.atoms.SymbolsInvoked
			End Get
		End Property

		''' <summary>Gets the text of the comment preceding the expression.</summary>
		Public ReadOnly Property CommentPrefix() As String
			Get
				If Me.atomPrefixComment Is Nothing Then Return ""
				Return Me.atomPrefixComment.Symbol
			End Get
		End Property

		''' <summary>Gets the text of the comment following the expression.</summary>
		Public ReadOnly Property CommentSuffix() As String
			Get
				If Me.atomSuffixComment Is Nothing Then Return ""
				Return Me.atomSuffixComment.Symbol
			End Get
		End Property

		''' <summary>Indicates whether dependencies are cleared when the evaluation is invalidated.</summary>
		Public Overridable ReadOnly Property ClearDependenciesOnEval() As Boolean
			Get
				' Function definitions keep their dependencies across evaluations; all other
				' expressions drop them when evaluated or invalidated.
				Return (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.Function) = 0
			End Get
		End Property

		''' <summary>Represents the main expression tree structure of the <see cref="Subexpression" /> type.</summary>
		''' <remarks>The expression in this tree structure is <see cref="SubexpressionParenthetical.Polish" /> and contains
		''' the main expression in the <see cref="AtomTypeEnum.RequestForValue">request for value</see> atoms
		''' included with expression rendering.</remarks>
		Friend subexpressionMain As New SubexpressionParenthetical(Me, True, False)

		''' <summary>Represents the tree structure for any <see cref="AtomTypeEnum.RequestForValue">request for value atom</see> 
		''' in the expression.</summary>
		''' <remarks>The expression in this tree structure is <see cref="SubexpressionParenthetical.Polish" /> and is relevant
		''' only to the expression rendering and is not incorporated into the main expression parsing or evaluation schemes.</remarks>
		Friend subexpressionRQV As SubexpressionParenthetical

		''' <summary>Represents a flag which is used to ensure that the EvaluationChanged event is suppressed when needed.</summary>
		Private suppressEvaluationChangedEvent As Boolean

		''' <summary>Represents a flag which is used to ensure that <see cref="Parsed" /> event is suppressed when needed.</summary>
		Private suppressParsedEvent As Boolean

		''' <summary>Flag indicating that a trace of evaluation should be kept in the debug 
		''' output window.</summary>
		Private lTrace As Boolean
		Public Property Trace() As Boolean
			Get
				Return Me.lTrace
			End Get
			Set(value As Boolean)
				Me.lTrace = value
			End Set
		End Property

		''' <summary>Represents any validation error, whether it be due to a parsing or evaluation error.</summary>
		Private lValidationLog As String = ""
		Public ReadOnly Property ValidationLog() As String Implements IExpression.ValidationLog
			Get
				Return Me.lValidationLog
			End Get
		End Property

		''' <summary>Represents the current de-referenced evaluated expression value.</summary>
		Private lValue As New GeneralValue
		Friend ReadOnly Property Value() As GeneralValue
			Get
				Return Me.lValue
			End Get
		End Property

		Public ReadOnly Property ValueReadOnly() As GeneralValueReadOnly
			Get
				' A new read-only wrapper is created on each call.
				Return New GeneralValueReadOnly(Me.lValue)
			End Get
		End Property


		''' <summary>Represents the current de-referenced evaluated request for value.</summary>
		Private lValueRQV As New GeneralValue
		Friend ReadOnly Property ValueRQV() As GeneralValue
			Get
				Return Me.lValueRQV
			End Get
		End Property

		Public Event EvaluationChanged As EventHandler Implements IExpression.EvaluationChanged

		Public Event RenderModeChanged As EventHandler Implements IExpression.RenderModeChanged

		''' <summary>Occurs when a valid expression has been parsed.</summary>
		Public Event Parsed As EventHandler Implements IMathExpression.Parsed

		Private Shared nextHandle As Long = 1

		''' <summary>Represents a suggestion list of operator symbols, though not all of these
		''' are parsed at present.</summary>
		Public Shared operatorSuggestionList As String() = New String() {"<>", "+", "-", "^", "/", "*", ">", ">=", "<", "<=", "=", "=?",
	   ":", "->"}

		''' <summary>Represents a suggestion list of units symbols.</summary>
		Public Shared unitsSuggestionList As List(Of String)

		''' <summary>Determines whether recursive evaluation of this expression is allowed.</summary>
		Protected Overridable ReadOnly Property AllowEvalRecursive() As Boolean
			Get
				Return False
			End Get
		End Property

		''' <summary>Adds the provided dependency to the dependencies list for this expression.</summary>
		''' <param name="d">A <see cref="Dependency">dependency</see>.</param>
		Protected Overridable Sub AddDependency(d As Dependency)
			Me.lDependencies.Add(d)
		End Sub

		''' <summary>Checks the calling expression for circular assignment to a symbol in the expression
		''' system or to an interior expression, whether functional or constant expression type.</summary>
		''' <returns>Returns a boolean value indicating the result of the check.</returns>
		Friend Shared Function CheckForCircularAssignment(mx As MathExpression) As Boolean
			Dim syms As List(Of SymbolDefinition) 'Holds a list of compound symbol references already encountered.
			With mx

				' The result is cached until isCircularCheckUpdated is cleared. That happens when
				' evaluation is invalidated, when parsed data is cleared, and on symbol
				' notifications.
				If .isCircularCheckUpdated Then Return .isCircular
				.isCircular = False

				If (.ExpressionDescriptor And MathExpressionDescriptorEnum.None) <> 0 Then
				' An expression that assigns no symbol cannot be circular.
				ElseIf .SymbolDefAssigned Is Nothing Then

				Else
					syms = New List(Of SymbolDefinition)
					' With a = b + 1 and b = 2a, checking the first expression follows b to its
					' assigning expression, finds a invoked there, and reports a cycle.
					If CheckForCircularAssignment(mx, mx, syms) Then
						.isCircular = True
					Else
						If syms.Contains(.SymbolDefAssigned) Then .isCircular = True
					End If
				End If
				.isCircularCheckUpdated = True
			End With
			Return mx.isCircular
		End Function

		''' <summary>Does the work of checking the calling expression for circular assignment to a symbol in the expression
		''' system or to an interior expression, whether functional or constant expression type.</summary>
		''' <param name="mxBase">Represents the base math expression.</param>
		''' <param name="mx">Represents the current math expression.</param>
		''' <param name="syms">Represents the a list of the current symbol definitions encountered (upon entry empty).</param>
		''' <returns>Returns a boolean value indicating the result of the check.</returns>
		Private Shared Function CheckForCircularAssignment(mxBase As MathExpression, mx As MathExpression, syms As List(Of SymbolDefinition)) As Boolean
			Dim mxRef As MathExpression 'Holds a reference to a (possibly nested) math expression anywhere in the expression tree.
			Dim sdRef As SymbolDefinition 'Holds a reference to a current symbol definition.

			For Each sdRef In mx.SymbolsInvoked
				' Any invoked symbol equal to the base expression's assigned symbol, at any depth,
				' is a cycle.
				If sdRef Is mxBase.SymbolDefAssigned Then Return True
				' Only symbols assigned by math expressions are followed. syms prevents visiting
				' the same definition twice, which also stops loops that do not pass through the
				' base expression.
				If sdRef.AssignmentType = SymbolAssignmentTypeEnum.MathExpression AndAlso Not syms.Contains(sdRef) Then
					syms.Add(sdRef)
					mxRef = DirectCast(sdRef.AssigningExpression, MathExpression)
					' A cached result from another expression is reused instead of walking its
					' symbols again.
					If mxRef.isCircularCheckUpdated Then
						If mxRef.isCircular Then Return True
					ElseIf CheckForCircularAssignment(mxBase, mxRef, syms) Then
						Return True

					End If
				End If
			Next
			Return False
		End Function

		''' <summary>Clears all dependencies between the calling expression (the depender)
		''' and all dependees.</summary>
		Protected Overridable Sub ClearDependencies()
			' Each dependency detaches itself from its dependee before the list is emptied.
			For Each d As Dependency In Me.lDependencies
				d.Dispose()
			Next
			Me.lDependencies.Clear()
		End Sub

		''' <summary>
		''' These are bit flags that can be combined. For example, KeepSymbolDependencies Or
		''' KeepAtomWordRanges (3) keeps both while everything else is cleared.
		''' </summary>
		Protected Enum ClearParsedDataFlags
			ClearAll = 0
			KeepSymbolDependencies = 1
			KeepAtomWordRanges = 2
			KeepMainSubexpression = 4
		End Enum

		''' <summary>Clears the parsed data of the associated expression. Flags can be used to indicate if the 
		''' underlying symbol dependencies should not be cleared, retaining them within the parsed data scheme.</summary>
		''' <param name="flags">Flag(s) dictating whether to Keep the underlying symbol definitions 
		''' dependency list within the parsed data or remove the symbol definitions so as not to be a dependent upon.</param>
		Protected Overridable Sub ClearParsedData(flags As ClearParsedDataFlags)

			' Parse and Layout walk these lists, so clearing them from inside either process is
			' refused with an exception.
			If Me.isParsing Then Throw New Exception("Call to ClearParsedData method during Parse.")
			If Me.isLayingout Then Throw New Exception("Call to ClearParsedData method during Layout.")
			' Layout requests are ignored while the data is half cleared. The previous setting is
			' restored at the end, so a caller that had already suppressed layout keeps it
			' suppressed.
			Dim wasIgnoreLayoutRequest As Boolean = Me.ignoreLayoutRequest 'Holds the previous layout status.
			If Not wasIgnoreLayoutRequest Then Me.ignoreLayoutRequest = True

			' Symbol dependencies must be removed before atoms.Clear, because
			' RemoveSymbolDependencies reads the invoked symbols from the atoms list that Clear
			' empties.
			If (flags And ClearParsedDataFlags.KeepSymbolDependencies) = 0 Then Me.RemoveSymbolDependencies()

			Me.atoms.Clear()
			Me.localSymbols.Clear()
			If (flags And ClearParsedDataFlags.KeepAtomWordRanges) = 0 Then
				Me.atomWordCharRanges.Clear()
				Me.lSpellCheckCharRanges = Nothing
			End If
			' Keeping the main subexpression also keeps the assigned symbol, comments, values and
			' function arguments. Dependencies, validity, the circular check and the evaluation
			' state are reset regardless of the flags.
			If (flags And ClearParsedDataFlags.KeepMainSubexpression) = 0 Then
				Me.subexpressionAssignment = Nothing
				Me.lAtomSymbolAssigned = Nothing
				Me.atomFlag = Nothing
				Me.atomPrefixComment = Nothing
				Me.atomSuffixComment = Nothing
				Me.atomRQV = Nothing
				GeneralValue.Clear(Me.lValue)
				GeneralValue.Clear(Me.lValueRQV)
				Me.subexpressionMain.Clear()
				' -1 means no character is valid, so Layout measures the whole input as plain
				' text.
				Me.indexLastValidChar = -1
				Me.lExpressionDescriptor = MathExpressionDescriptorEnum.None
				Me.subexpressionRQV = Nothing
				Me.functionArgSymbols.Clear()
				Me.functionArgSymbolDefinitions.Clear()
				Me.indexRQVAtom = -1
			End If
			Me.ClearDependencies()
			Me.isCircular = False
			Me.isCircularCheckUpdated = False
			Me.lIsValid = False
			Me.isValidForEval = False
			Me.isValidForDepList = False
			InvalidateLayout(Me)
			' Invalidating evaluation raises EvaluationChanged only if the expression had been
			' evaluated.
			UpdateEvaluationState(False)
			Me.ignoreLayoutRequest = wasIgnoreLayoutRequest
		End Sub

		''' <summary>Represents the current <see cref="AtomWordCharRange" /> atom containing the user editing position.</summary>
		Private editingCharRange As AtomWordCharRange

		''' <summary>Represents the index (character location) in the input string of the user
		''' editing caret position.</summary>
		Private editingCharIndex As Integer

		''' <summary>Represents the current length of the word in the input string currently being edited.</summary>
		Private editingWordLength As Integer = -1

		''' <summary>Represents the current input string being edited.</summary>
		Protected editingWordSelection As String = ""

		''' <summary>Represents the length of the current word selection.  If longer than the
		''' current word in the input string being edited, this represents the length of the current
		''' selection into the next, possibly multiple words.</summary>
		Private editingWordSelectionLength As Integer = -1

		''' <summary>Represents the index of the start of the current word in the input string 
		''' currently being edited.</summary>
		Private editingWordStart As Integer = -1

		''' <summary>Represents a list of key words representing a list of suggestions to provide to the user during editing.</summary>
		Protected functionArgKeyWords As String()

		''' <summary>Represents a list of function or syntactical operators which behave differently from one another
		''' with respect to suggestions provided to the user during editing.</summary>
		Protected functionArgSpecialType As FunctionArgSpecialTypeEnum

		''' <summary>Represents the list of tables, if any, from which symbol suggestions may be provided to the user
		''' during editing.</summary>
		Private functionArgTables As New List(Of Table)

		''' <summary>Represents the preferred function metadata from which the current argument suggestions
		''' are discerned, chosen from multiple possible overloads.</summary>
		Friend functionPreferred As FunctionMetadata

		''' <summary>Represents a flag indicating whether the expression is in user editing mode.</summary>
		Private lIsUserEditing As Boolean
		Public Property IsUserEditing() As Boolean Implements IExpression.IsUserEditing
			Get
				Return Me.lIsUserEditing
			End Get
			Set(value As Boolean)
				Me.lIsUserEditing = value
				' Entering editing mode reparses with EvaluationChanged and Parsed suppressed, so
				' the word ranges used for suggestions are rebuilt without notifying listeners.
				' The reparse happens on every assignment of True, even if the mode was already
				' on.
				If value Then
					Me.suppressEvaluationChangedEvent = True
					Me.suppressParsedEvent = True
					Me.Parse()
					Me.suppressEvaluationChangedEvent = False
					Me.suppressParsedEvent = False
				Else
					' Leaving editing mode discards the word ranges and all suggestion state.
					Me.atomWordCharRanges.Clear()
					Me.ClearSuggestions()
				End If
			End Set
		End Property

		''' <summary>Represents a flag specifying whether the current word in edit should be simply 
		''' inserted within the current word in the input string or replace it completely.</summary>
		Private replaceEditingWord As Boolean

		''' <summary>Contains a list of comment ranges to be checked for spelling.</summary>
		Private lSpellCheckCharRanges() As CharacterRange

		''' <summary>Represents the method signature for handling suggestions found during user editing.</summary>
		Friend Delegate Sub SuggestionsFoundDelegate(args As SuggestionsFoundArgs)

		''' <summary>This method must be invoked before invoking SearchForSuggestions for
		''' in SearchForSuggestions to return the desired arguments object.</summary>
		Friend Sub ClearSuggestions()
			' -1 marks each editing position as unset; FindEditingAtom sets them only when the
			' caret falls within a word range.
			Me.editingCharIndex = -1
			Me.editingCharRange = Nothing
			Me.editingWordLength = -1
			Me.editingWordSelection = ""
			Me.editingWordSelectionLength = -1
			Me.editingWordStart = -1
			Me.functionArgKeyWords = Nothing
			Me.functionArgSpecialType = FunctionArgSpecialTypeEnum.None
			Me.functionArgTables.Clear()
			Me.functionPreferred = Nothing
			Me.replaceEditingWord = False
		End Sub

		''' <summary>Evaluates the expression set and stores the values internally in the associated
		''' variable instances.</summary>
		''' <returns>Indicates whether a valid evaluation was performed or not.</returns>
		Public Overridable Function Evaluate() As Boolean Implements IExpression.Evaluate

			' Order matters: an invalid expression is never evaluated, an evaluated one returns at
			' once without redoing work, and re-entry is refused unless AllowEvalRecursive permits
			' it.
			If Not Me.lIsValid Then Return False
			If Me.lIsEvaluated Then Return True
			If Me.lIsEvaluating AndAlso Not Me.AllowEvalRecursive Then
				Me.lValidationLog = "Evaluation in progress."
				Return False
			End If
			' A deferred reparse runs with EvaluationChanged and Parsed suppressed, so evaluating
			' does not notify listeners about the parse it triggers.
			If Me.reparseOnEval Then
				Me.reparseOnEval = False
				Me.suppressEvaluationChangedEvent = True
				Me.suppressParsedEvent = True
				Me.Parse()
				Me.suppressParsedEvent = False
				Me.suppressEvaluationChangedEvent = False
			End If
			If Me.lTrace Then TempWriter.WriteLine("Evaluate: " & Me.ToString, True, 0)
			Me.lIsEvaluating = True
			Dim err As String  'Holds a possible error message during evaluation.
			Dim wasEvaluated = False 'Flag indicating whether the expression is evaluated fully.
			' Symbols cannot be resolved without an expression system, so such an expression fails
			' here.
			If Me.atoms.SymbolsInvoked.Count <> 0 AndAlso Me.ExpressionSystem Is Nothing Then
				Me.lValidationLog = "Expression has symbols but is not associated with an expression system."
			ElseIf CheckForCircularAssignment(Me) Then ' Symbol assigned to this expression is invoked in same expression.
				Me.lValidationLog = "Circular expression reference to assigned symbol."
			Else
				Dim isSymbolError As Boolean = False 'Flag indicating that an invoked symbol could not be evaluated.
				For Each sd As SymbolDefinition In Me.atoms.SymbolsInvoked
					' Function, object reference, unevaluable and table symbols are not evaluated
					' up front. Every other invoked symbol must evaluate to a typed value before
					' this expression is evaluated.
					If sd.AssignmentType <> SymbolAssignmentTypeEnum.FunctionalExpression AndAlso
					 sd.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference AndAlso
				   sd.AssignmentType <> SymbolAssignmentTypeEnum.NotEvaluable AndAlso
					 sd.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
						If sd.Evaluate Then
							' A symbol that evaluates successfully but to a value of type None
							' still fails the evaluation.
							If sd.Value.ValueType = ValueTypeEnum.None Then
								Me.lValidationLog = "Symbol '" & sd.Symbol & "' evaluates to null type."
								isSymbolError = True
								Exit For
							End If
						Else
							Me.lValidationLog = "Could not evaluate symbol '" & sd.Symbol & "': " & sd.ValidationLog
							isSymbolError = True
							Exit For
						End If
					End If
				Next
				If Not isSymbolError Then
					err = ""
					If Not Me.Evaluate(err) Then
						Me.lValidationLog = "An error occurred during evaluation"
						If err = "" Then
							Me.lValidationLog &= "."
						Else
							Me.lValidationLog &= ": " & err
						End If
					Else
						If Me.lTrace Then TempWriter.WriteLine("Evaluated: " & Me.ToString, True, 0)
						Me.lValidationLog = "Evaluated"
						wasEvaluated = True
					End If
				End If
			End If
			' lIsEvaluating is cleared before the state is updated, so handlers of
			' EvaluationChanged see this expression as no longer evaluating.
			Me.lIsEvaluating = False
			If wasEvaluated Then
				UpdateEvaluationState(True)
			Else
				' On failure lIsEvaluated stays False and only the layout is invalidated, so the
				' validation log can be displayed.
				InvalidateLayout(Me)
			End If
			Return Me.lIsEvaluated
		End Function

		''' <summary>Evaluates the current expression to produce a <see cref="GeneralValue" /> with the provided function arguments
		''' as local <see cref="SymbolDefinition" /> objects generated expressly for the purpose.</summary>
		''' <param name="functionArgs">A list of supplied function arguments.</param>
		''' <param name="returnValue">The <see cref="GeneralValue" /> object expected to be provided by the expression.</param>
		''' <param name="errorMessage">Any error returned by the method during evaluation of this expression.</param>
		''' <returns>A boolean value indicating whether a valid evaluation was performed or not</returns>
		Friend Overridable Function Evaluate(functionArgs As List(Of GeneralValue), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
			Dim argIndex As Integer 'Holds the index of the argument within the list being processed.
			Dim isEvaluated As Boolean
			' This overload skips the lIsEvaluated shortcut and the circular check. It evaluates
			' on every call, because each call may bind different argument values.
			If Not Me.isValidForEval Then
				errorMessage = "'" & Me.ToString & "' " & Me.lValidationLog
				Return False
			End If
			If (Me.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) = 0 Then
				Throw New Exception("method only valid for function definition")
			End If

			' The argument count must match the declared count exactly; both too few and too many
			' fail.
			If functionArgs.Count <> Me.functionArgSymbols.Count Then
				errorMessage = "Function expression expects " & Me.functionArgSymbols.Count.ToString &
				 " arguments, but only " & functionArgs.Count.ToString & " were passed."
				Return False
			End If
			' The deferred reparse runs before the arguments are bound, so the constants are set
			' on the argument definitions that exist after the reparse.
			If Me.reparseOnEval Then
				Me.reparseOnEval = False
				Me.suppressEvaluationChangedEvent = True
				Me.suppressParsedEvent = True
				Me.Parse()
				Me.suppressParsedEvent = False
				Me.suppressEvaluationChangedEvent = False
			End If
			' Arguments bind by position: functionArgs(0) becomes the value of the first declared
			' argument name.
			For argIndex = 0 To functionArgs.Count - 1
				SymbolDefinition.SetConstant(Me.functionArgSymbolDefinitions(Me.functionArgSymbols(argIndex)), functionArgs(argIndex))
			Next

			Dim s As SymbolDefinition 'Holds a reference to a symbol referenced by this expression.

			isEvaluated = False
			If Me.atoms.SymbolsInvoked.Count <> 0 AndAlso Me.ExpressionSystem Is Nothing Then
				errorMessage = "Expression has symbols but is not associated with an expression system."
			Else
				Dim isSymbolError As Boolean = False 'Flag indicating that an invoked symbol could not be evaluated.
				For Each s In Me.atoms.SymbolsInvoked
					If s.AssignmentType <> SymbolAssignmentTypeEnum.FunctionalExpression AndAlso
				   s.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference AndAlso
				   s.AssignmentType <> SymbolAssignmentTypeEnum.NotEvaluable AndAlso
				   s.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
						If s.Evaluate Then
							If s.Value.ValueType = ValueTypeEnum.None Then
								errorMessage = "Symbol '" & s.Symbol & "' evaluates to null type."
								isSymbolError = True
								Exit For
							End If
						Else
							errorMessage = "Could not evaluate symbol '" & s.Symbol & "': " & s.ValidationLog
							isSymbolError = True
							Exit For
						End If
					End If
				Next
				If Not isSymbolError AndAlso Me.Evaluate(errorMessage) Then
					GeneralValue.Assign(Me.Value, returnValue)
					isEvaluated = True
				End If
			End If
			' A failed evaluation leaves the evaluation state unchanged.
			If isEvaluated Then UpdateEvaluationState(True)
			Return isEvaluated
		End Function

		''' <summary>Evaluates this expression using all its interior subexpressions recursively, arriving at 
		''' the evaluated value of the underlying <see cref="GeneralValue" />.</summary>
		''' <param name="errorMessage">Provides any error message should the evaluation fail.</param>
		''' <returns>Returns a boolean value signifying success or failure.</returns>
		Protected Function Evaluate(ByRef errorMessage As String) As Boolean
			' Non-function expressions drop their dependencies before evaluating, so only
			' dependencies registered from here on remain.
			If Me.ClearDependenciesOnEval Then Me.ClearDependencies()
			Dim v As New GeneralValue
			If Not SubexpressionParenthetical.EvaluateParentheticalBase(Me.subexpressionMain, 0, v, Nothing, errorMessage) Then Return False
			' The main value is stored before the request for value is evaluated; a failure in the
			' request for value part returns False but leaves the main value set.
			GeneralValue.Assign(v, Me.lValue)
			' v is reused. Without a request for value it still holds the main value, so ValueRQV
			' then equals Value.
			If Me.subexpressionRQV IsNot Nothing Then
				If Not Me.subexpressionRQV.Evaluate(v, errorMessage) Then Return False
			End If
			' v stores the value of the subexpressionRQV if present.
			GeneralValue.Assign(v, Me.lValueRQV)
			Return True
		End Function

		''' <summary>Retrieves the formatted number as a string.</summary>
		''' <param name="n">A number to convert to a string.</param>
		''' <returns>Returns a string version of the input number.</returns>
		Public Function GetFormattedNumber(n As Double) As String
			' "auto" picks a format for each number through Math1.NumberFormat; any other string
			' is applied as a .NET numeric format string as it stands.
			If Me.lNumberFormat = "auto" Then Return n.ToString(Math1.NumberFormat(n))
			Return n.ToString(Me.lNumberFormat)
		End Function

		''' <summary>Represents a means of getting the first-level parent expression of a given expression
		''' context including interior expression owners, expression systems, and tables.</summary>
		''' <param name="xs">Represents a reference to an expression system to be analyzed.</param>
		''' <returns>Returns the base math expression system for use in the calling context.</returns>
		Public Shared Function GetExpressionSystemRecursive(xs As IMathExpressionSystem) As ExpressionSystem
			If xs Is Nothing Then Return Nothing
			' Tables and capsules are unwrapped through their owner system until an
			' ExpressionSystem is reached; any other implementation yields Nothing.
			If GetType(ExpressionSystem).IsAssignableFrom(xs.GetType) Then Return DirectCast(xs, ExpressionSystem)
			If GetType(Table).IsAssignableFrom(xs.GetType) Then Return GetExpressionSystemRecursive(DirectCast(xs, Table).ExpressionSystem)
			If GetType(ExpressionSystemCapsule).IsAssignableFrom(xs.GetType) Then Return GetExpressionSystemRecursive(DirectCast(xs, ExpressionSystemCapsule).ExpressionSystem)
			Return Nothing
		End Function

		''' <summary>Obtains the format string to convert the provided number to a string.</summary>
		''' <param name="n">A number to serve as input to a format string.</param>
		''' <returns>Returns the format string based on the number passed.</returns>
		''' <remarks>Primarily used with testing using various display units.</remarks>
		Public Function GetNumberFormat(n As Double) As String Implements IExpression.GetNumberFormat
			If Me.lNumberFormat = "auto" Then Return Math1.NumberFormat(n)
			Return Me.lNumberFormat
		End Function

		''' <summary>Invalidates an expression.</summary>
		''' <param name="mx">An active expression.</param>
		''' <remarks></remarks>
		Public Shared Sub InvalidateEvaluation(mx As MathExpression)
			mx.UpdateEvaluationState(False)
		End Sub

		''' <summary>Invalidates the layout data for the specified expression.</summary>
		''' <param name="mx">An expression.</param>
		''' <remarks></remarks>
		Public Shared Sub InvalidateLayout(mx As MathExpression)
			' Both the saved character layouts and the layout size become stale. Layout rebuilds
			' the size, and the character layouts have to be saved again.
			mx.lIsLayoutSaved = False
			mx.isLayoutUpdated = False
		End Sub

		''' <summary>Constructor for this class setting the default values for the class members and updates the handle of the object.</summary>
		Public Sub New()
			' Handles come from a shared counter starting at 1, so each instance created in the
			' process gets a distinct value.
			Me.lHandle = nextHandle
			nextHandle += 1
		End Sub

		''' <summary>Raised by a dependency when the dependee is recreated in the math expression.  This is only raised
		''' by certain dependency types which occur as inner methods of <see cref="MathExpression.Parse" /> method
		''' and related methods.</summary>
		''' <param name="d">Represents a dependency which has been recreated in the owner expression.</param>
		''' <remarks></remarks>
		Protected Overridable Sub NotifyDependencyRecreated(d As Dependency)
		End Sub

		''' <summary>Raised by an underlying dependency when the item being depended 
		''' upon has been evaluated or re-evaluated since the time of dependency
		''' initiation.</summary>
		''' <param name="d">Represents the invalidated dependency.</param>
		''' <remarks></remarks>
		Public Overridable Sub NotifyDependencyInvalidated(d As Dependency)

			' Changes reported while this expression is evaluating are ignored, so evaluating a
			' dependee from inside Evaluate does not invalidate the result being built.
			If Me.lIsEvaluating Then Exit Sub

			If Me.lIsEvaluated Then InvalidateEvaluation(Me)
			' ExpressionSystem must be set here. The expression is reported as outdated even when
			' it was not evaluated, and an auto-evaluating system re-evaluates at once.
			Me.ExpressionSystem.NotifyEvaluationOutdated(Me)
			If Me.ExpressionSystem.AutoEvaluate Then Me.ExpressionSystem.Evaluate()
		End Sub


		''' <summary>Represents a change in the assignment type of the assigned symbol.</summary>
		Friend Sub NotifySymbolAssignmentTypeChanged(sd As SymbolDefinition) Implements IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
			Me.isCircularCheckUpdated = False 'Indicates that the circular dependency check should be checked externally.
			' A valid expression always reparses, because the atom types CloseSymbolAtom chooses
			' depend on the assignment type. An invalid one reparses only when the symbol became a
			' table and no parse is running.
			If Me.lIsValid Then
				Me.Parse()
			Else
				If Not Me.isParsing Then
					If sd.AssignmentType = SymbolAssignmentTypeEnum.Table Then
						Me.Parse()
					End If
				End If
			End If
		End Sub

		''' <summary>Represents a change in the evaluation of the assigned symbol.</summary>
		Friend Sub NotifySymbolEvaluationChanged(sd As SymbolDefinition, e As EventArgs) Implements IDependentOnSymbol.NotifySymbolEvaluationChanged
			Dim isReparseRqd As Boolean 'Holds an internal flag indicating if reparse is required
			Dim suppress As Boolean
			' Only valid expressions react, and not while they are evaluating or parsing.
			If Me.lIsValid Then
				If Me.lIsEvaluating Then Exit Sub
				If Me.isParsing Then Exit Sub
				Dim eval = Me.lIsEvaluated
				' A table symbol only matters when one of this expression's table dependencies on
				' that same table has an evaluated item; otherwise the change is ignored. When it
				' matters, EvaluationChanged is raised even if this expression was not evaluated.
				If sd.AssignmentType = SymbolAssignmentTypeEnum.Table Then
					For Each d As Dependency In Me.lDependencies
						If d.DependencyType = DependencyTypeEnum.Table Then
							Dim tblD = DirectCast(d, Table.TableDependency)
							If tblD.Table Is sd.AssigningExpression AndAlso tblD.HasEvaluatedItem Then
								isReparseRqd = True
								Exit For
							End If
						End If
					Next
					If Not isReparseRqd Then Exit Sub
					eval = True
				End If
				' The circular check is redone first, because isCircular decides below whether the
				' system is told the expression is outdated.
				Me.isCircularCheckUpdated = False ' flags to always check for circular references afterwards.
				CheckForCircularAssignment(Me)
				' The event from UpdateEvaluationState is held back and raised once at the end,
				' and only if the expression had been evaluated or depends on the table.
				suppress = Me.suppressEvaluationChangedEvent
				If Not suppress Then Me.suppressEvaluationChangedEvent = True
				UpdateEvaluationState(False)
				Me.suppressEvaluationChangedEvent = suppress
				' A circular expression is not reported as outdated.
				If Not Me.isCircular Then Me.ExpressionSystem.NotifyEvaluationOutdated(Me)
				If eval Then RaiseEvent EvaluationChanged(Me, New EventArgs)
			End If
		End Sub

		''' <summary>Removes the expression as a dependent of the invoked symbols and as the assigning expression of the assigned symbol.</summary>
		''' <param name="mx">Represents the expression.</param>
		''' <param name="atomSymbolAssigned">Represents the atom of the symbol assigned by the expression, if any.</param>
		''' <param name="symbolsInvoked">Represents the symbols invoked by the expression.</param>
		Private Shared Sub RemoveSymbolDependencies(mx As MathExpression, atomSymbolAssigned As AtomSymbol, symbolsInvoked As IEnumerable(Of SymbolDefinition))
			' The expression stops being a dependent of each invoked symbol and, if it assigns
			' one, stops being that symbol's assigning expression.
			For Each sd As SymbolDefinition In symbolsInvoked
				SymbolDefinition.RemoveDependentExpression(sd, mx)
			Next
			If atomSymbolAssigned IsNot Nothing AndAlso atomSymbolAssigned.SymbolDef IsNot Nothing Then
				SymbolDefinition.RemoveAssigningExpression(atomSymbolAssigned.SymbolDef, mx)
			End If
		End Sub

		''' <summary>Removes the symbol dependencies of this expression if it is a member of an expression system.</summary>
		Friend Sub RemoveSymbolDependencies() Implements IExpression.RemoveSymbolDependencies
			' An expression outside any expression system never registered with symbols.
			If Me.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then Exit Sub
			RemoveSymbolDependencies(Me, Me.lAtomSymbolAssigned, Me.atoms.SymbolsInvoked)
		End Sub

		''' <summary>Sets the owner expression system and the member status of this expression.</summary>
		''' <param name="xs">Represents the expression system.</param>
		''' <param name="memberType">Represents the member status within the expression system.</param>
		Public Sub SetExpressionSystem(xs As ExpressionSystem, memberType As ExpressionSystemMemberTypeEnum) Implements IMathExpression.SetExpressionSystem
			Dim ixs As IExpressionSystem = xs
			SetExpressionSystem(Me, ixs, memberType)
		End Sub

		''' <summary>Sets the owner expression system and the member status of the specified expression.</summary>
		''' <param name="mx">Represents the expression.</param>
		''' <param name="xs">Represents the expression system.</param>
		''' <param name="memberType">Represents the member status within the expression system.</param>
		Public Shared Sub SetExpressionSystem(mx As MathExpression, xs As IMathExpressionSystem, memberType As ExpressionSystemMemberTypeEnum)
			If mx.lTrace Then TempWriter.WriteLine("SetExpressionSystem: " & mx.ToString, True, 0)
			' With the same system and member type there is nothing to do, and no reparse happens.
			If mx.lExpressionSystem Is xs AndAlso memberType = mx.lExpressionSystemMemberType Then Exit Sub
			Dim prevMemberType As ExpressionSystemMemberTypeEnum 'Holds the previous member status.
			Dim prevExpressionSystem As IExpressionSystem = mx.lExpressionSystem 'Holds the previous expression system.
			prevMemberType = mx.lExpressionSystemMemberType
			' A persistent member is removed from its old system when it moves to another system
			' or loses persistent status.
			If mx.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
				If xs IsNot mx.lExpressionSystem OrElse memberType <> ExpressionSystemMemberTypeEnum.Persistent Then
					mx.lExpressionSystem.Remove(mx)
				End If
			End If
			mx.lExpressionSystem = DirectCast(xs, IExpressionSystem)
			mx.lExpressionSystemMemberType = memberType
			' Without a system, the member type is forced to None and parsed data is cleared,
			' since symbols cannot be resolved. With a system, the expression is reparsed against
			' that system's symbols.
			If mx.lExpressionSystem Is Nothing Then
				mx.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None
				mx.ClearParsedData(ClearParsedDataFlags.ClearAll)
			Else
				If memberType = ExpressionSystemMemberTypeEnum.Persistent Then mx.lExpressionSystem.AddExpression(mx)
				mx.Parse()
			End If
			' The old system is re-evaluated before the new one. Each is re-evaluated only when it
			' auto-evaluates and the expression was, or becomes, a persistent member of it.
			If prevExpressionSystem IsNot Nothing AndAlso prevMemberType = ExpressionSystemMemberTypeEnum.Persistent AndAlso
			 prevExpressionSystem.AutoEvaluate Then
				prevExpressionSystem.Evaluate()
			End If
			If xs IsNot Nothing AndAlso memberType = ExpressionSystemMemberTypeEnum.Persistent AndAlso xs.AutoEvaluate Then
				DirectCast(xs, IExpressionSystem).Evaluate()
			End If
		End Sub

		Public Overrides Function ToString() As String
			' The handle is formatted with group separators, for example "mx(1,234) a = b + 1".
			Return "mx(" & Me.lHandle.ToString("#,##0") & ") " & Me.lInputString
		End Function

		''' <summary>Allows an expression to notify dependents when its evaluation state has changed.</summary>
		''' <param name="value">A boolean value indicating the state of evaluation to which the expression value should be set.</param>
		Protected Sub UpdateEvaluationState(value As Boolean)
			' Invalidating always resets the circular check, even when the expression was already
			' unevaluated.
			If Not value Then Me.isCircularCheckUpdated = False
			' With no change of state there is no layout invalidation and no event.
			If value = Me.lIsEvaluated Then Exit Sub
			Me.lIsEvaluated = value
			InvalidateLayout(Me)
			' Going unevaluated drops the dependencies of non-function expressions; function
			' definitions keep theirs.
			If Not Me.lIsEvaluated AndAlso Me.ClearDependenciesOnEval Then Me.ClearDependencies()
			If Not Me.suppressEvaluationChangedEvent Then RaiseEvent EvaluationChanged(Me, New EventArgs)
		End Sub

		''' <summary>Flag indicating whether a pass/fail flag is displayed after the evaluated expression.</summary>
		Private lHasFlag As Boolean
		Public Property HasFlag() As Boolean
			Get
				Return Me.lHasFlag
			End Get
			Set(value As Boolean)
				If Me.lHasFlag = value Then Exit Property
				Me.lHasFlag = value
				InvalidateLayout(Me)
				' The flag atom is rebuilt by Layout, and turning the flag off drops it so nothing
				' stale remains.
				If Not Me.lHasFlag Then Me.atomFlag = Nothing
			End Set
		End Property

		''' <summary>Represents the threshold at or below which the expression value displays <see cref="FlagText0" />.</summary>
		Private lFlagPole As Double = 1
		Public Property FlagPole() As Double
			Get
				Return Me.lFlagPole
			End Get
			Set(value As Double)
				Me.lFlagPole = value
				InvalidateLayout(Me)
			End Set
		End Property

		''' <summary>Represents the text to display when the value is at or below the flag threshold.</summary>
		Private lFlagText0 As String = "OK"
		Public Property FlagText0() As String
			Get
				Return Me.lFlagText0
			End Get
			Set(value As String)
				Me.lFlagText0 = value
				InvalidateLayout(Me)
			End Set
		End Property

		''' <summary>Represents the text to display when the value is above the flag threshold.</summary>
		Private lFlagText1 As String = "NG"
		Public Property FlagText1() As String
			Get
				Return Me.lFlagText1
			End Get
			Set(value As String)
				Me.lFlagText1 = value
				InvalidateLayout(Me)
			End Set
		End Property

		''' <summary>Represents the amount of the height of the layout to be allocated to the
		''' ascent (above) the baseline.</summary>
		Private lAscent As Single
		Public ReadOnly Property Ascent() As Single Implements IMathExpression.Ascent
			Get
				Return Me.lAscent
			End Get
		End Property

		''' <summary>Represents the baseline to bottom clearance (height) of the layout.</summary>
		Public ReadOnly Property Descent() As Single Implements IMathExpression.Descent
			Get
				' Height is ascent plus descent, so a Height of 20 with Ascent 14 gives Descent 6.
				Return Me.lSize.Height - Me.lAscent
			End Get
		End Property

		''' <summary>Represents a list of boolean values indicating whether or not the given character location of the atom list is hidden.</summary>
		Friend charHidden() As Boolean 'Holds an array of boolean hidden flags for each of the chars.

		''' <summary>Represents the rectangular layout, including the trailing space after the character,
		''' of the character.</summary>
		Friend charLayouts() As RectangleF

		''' <summary>Represents the current font family.</summary>
		Private lFontFamily As New FontFamily("Times New Roman")
		Public ReadOnly Property FontFamily() As FontFamily Implements IMathExpression.FontFamily
			Get
				Return Me.lFontFamily
			End Get
		End Property

		''' <summary>Represents the current base font size.</summary>
		Private lFontSize As Single = 12
		Public ReadOnly Property FontSize() As Single Implements IMathExpression.FontSize
			Get
				Return Me.lFontSize
			End Get
		End Property

		''' <summary>Indicates that the expression has a request for value atom following the main 
		''' body of the expression.</summary>
		Public ReadOnly Property HasReqeustForValue() As Boolean Implements IMathExpression.HasReqeustForValue
			Get
				Return (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue) > 0
			End Get
		End Property

		''' <summary>Indicates the height of the layout.</summary>
		Public Property Height() As Single Implements IMathExpression.Height
			Get
				Return Me.lSize.Height
			End Get
			Friend Set(value As Single)
				Me.lSize.Height = value
			End Set
		End Property

		''' <summary>Represents a flag indicating that <see cref="MathExpression.charLayouts" /> is updated.</summary>
		Private lIsLayoutSaved As Boolean
		Public ReadOnly Property IsLayoutSaved() As Boolean
			Get
				Return Me.lIsLayoutSaved
			End Get
		End Property

		''' <summary>Represents a flag determining whether to save character layout data.</summary>
		Public Property SaveLayout() As Boolean
			Get
				Return Me.lSaveLayout
			End Get
			Set(value As Boolean)
				Me.lSaveLayout = value
			End Set
		End Property

		''' <summary>Provides the number format to be applied during layout of the expression.</summary>
		Private lNumberFormat As String = "auto"
		Public Property NumberFormat() As String
			Get
				Return Me.lNumberFormat
			End Get
			Set(value As String)
				If value = Me.lNumberFormat Then Exit Property
				Me.lNumberFormat = value
				InvalidateLayout(Me)
				RaiseEvent RenderModeChanged(Me, New EventArgs)
			End Set
		End Property

		''' <summary>Represents the pen used to draw this expression.</summary>
		Private pen As New Pen(Brushes.Black, 0.4)

		''' <summary>Represents a flag determining whether to save character layout data.</summary>
		Private lSaveLayout As Boolean

		''' <summary>Represents the size of the layout.</summary>
		Private lSize As SizeF ' Size of rendered math expression.
		Public Property Size() As SizeF Implements IMathExpression.Size
			Get
				Return Me.lSize
			End Get
			Friend Set(value As SizeF)
				Me.lSize = value
			End Set
		End Property

		''' <summary>Contains the string format for this type of expression.</summary>
		Private Shared lStringFormat As StringFormat = Nothing
		Public Shared ReadOnly Property StringFormat() As StringFormat
			Get
				' The format is created once, from a clone of GenericTypographic so the shared
				' instance is not modified. MeasureTrailingSpaces makes trailing spaces count
				' toward measured widths.
				If lStringFormat Is Nothing Then
					lStringFormat = DirectCast(System.Drawing.StringFormat.GenericTypographic.Clone(), System.Drawing.StringFormat)
					With lStringFormat
						' Include trailing spaces in measurements.
						.FormatFlags = CType(.FormatFlags + StringFormatFlags.MeasureTrailingSpaces, StringFormatFlags)
					End With
				End If
				Return lStringFormat
			End Get
		End Property

		''' <summary>Indicates the width of the layout.</summary>
		Public Property Width() As Single Implements IMathExpression.Width
			Get
				Return Me.lSize.Width
			End Get
			Friend Set(value As Single)
				Me.lSize.Width = value
			End Set
		End Property

		''' <summary>Represents the list of word and character ranges of the parsed input string.</summary>
		Protected atomWordCharRanges As New List(Of AtomWordCharRange)

		''' <summary>Gets the formatted version of the font based on the instance's current font size 
		''' and other similar properties so as for rendering to remain consistent during zooming.</summary>
		''' <param name="level">Supplies the exponential level relative to the parent expression of
		''' which this expression is part.  The value determines a render scaling coefficient for the
		''' base font size.</param>
		''' <param name="context">Represents a context determining the <see cref="FontFamily">font family</see> and <see cref="FontStyle">emphasis style</see> for the font character.</param>
		''' <returns>The formatted font properly formatted for appropriate rendering.</returns>
		Friend Function GetFont(level As Integer, context As FontContextEnum) As Font Implements IExpression.GetFont
			' Each level reduces the base size by 30 percent of it, down to a floor of 30 percent.
			' With size 12, level 0 gives 12, level 1 gives 8.4, level 2 gives 4.8, and level 3 or
			' deeper gives 3.6.
			Dim ef As Single = CSng(Me.lFontSize * Math.Max(0.3, 1 - 0.3 * level))
			Dim fs As FontStyle = FontStyle.Regular
			If (context And FontContextEnum.Italic) <> 0 Then fs = FontStyle.Italic
			Dim ff As FontFamily
			' The Default context selects this expression's own font family; any other context
			' uses the system symbol family.
			If (context And FontContextEnum.Default) <> 0 Then
				ff = Me.lFontFamily
			Else
				ff = MathExpressions.ExpressionSystem.FontFamilySymbol
			End If
			GetFont = FontManager.GetFont(ff, ef, fs, GraphicsUnit.Pixel,
			 CType(1, Byte), False)
		End Function

		''' <summary>Gets the formatted version of the font based on the instance's current font size and other similar properties so as for rendering to remain consistent during zooming.</summary>
		''' <param name="level">Supplies the exponential level relative to the parent expression of which this expression is part.  The value determines a render scaling coefficient for the base font size.</param>
		''' <param name="context">Represents a context determining the <see cref="FontFamily">font family</see> and <see cref="FontStyle">emphasis style</see> for the font character.</param>
		''' <param name="g">Supplies the current graphics object.</param>
		''' <param name="fm">Supplies a reference to a <see cref="FontManager.FontMetrics" /> object which is
		''' set by this method.</param>
		''' <returns>The formatted font properly formatted for appropriate rendering.</returns>
		Friend Function GetFont(level As Integer, context As FontContextEnum, g As Graphics, ByRef fm As FontManager.FontMetrics) As Font Implements IExpression.GetFont
			' Same size and family rules as the overload without a graphics context.
			Dim ef As Single = CSng(Me.lFontSize * Math.Max(0.3, 1 - 0.3 * level))
			Dim fs As FontStyle = FontStyle.Regular
			If (context And FontContextEnum.Italic) <> 0 Then fs = FontStyle.Italic
			Dim ff As FontFamily
			If (context And FontContextEnum.Default) <> 0 Then
				ff = Me.lFontFamily
			Else
				ff = MathExpressions.ExpressionSystem.FontFamilySymbol
			End If
			GetFont = FontManager.GetFont(ff, ef, fs, GraphicsUnit.Pixel, g, fm,
			 CType(1, Byte), False)
		End Function

		''' <summary>Does the work of laying out the object to be displayed on the screen.</summary>
		''' <param name="g">Supplies the current graphics context.</param>
		Public Overloads Sub Layout(g As Graphics) Implements IMathExpression.Layout
			Dim p As PointF 'Holds the location of the start of the layout.
			Dim maxAscent As Single = 0 'Holds the largest ascent of the laid out parts.
			Dim maxDescent As Single = 0 'Holds the largest descent of the laid out parts.

			' Layout is skipped while parsed data is being cleared, when it is already current,
			' and when called again during layout.
			If Me.ignoreLayoutRequest Then Exit Sub

			If Me.isLayoutUpdated Then Exit Sub
			If Me.isLayingout Then Exit Sub
			Me.isLayingout = True
			' Partially valid input is laid out up to the last valid character, and the rest is
			' measured as plain text.
			If Me.IsValid OrElse Me.indexLastValidChar >= 0 Then
				Dim f As Font
				p = New PointF(0, 0)
				Me.Width = 0
				If (Me.ExpressionDescriptor And MathExpressionDescriptorEnum.PrefixComment) <> 0 Then
					With DirectCast(Me.atomPrefixComment, AtomComment)
						Me.atomPrefixComment.Measure(g)
						maxAscent = Math.Max(maxAscent, .Ascent)
						maxDescent = Math.Max(maxDescent, .Descent)
						Me.Width += .Width
					End With
				End If
				If (Me.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then
					With Me.subexpressionAssignment
						.Measure(g)
						.Layout(g, p)
						maxAscent = Math.Max(maxAscent, .Ascent)
						maxDescent = Math.Max(maxDescent, .Descent)
						Me.Width += .Width
					End With
				End If
				With Me.subexpressionMain
					.Measure(g)
					.Layout(g, p)
					maxAscent = Math.Max(maxAscent, .Ascent)
					maxDescent = Math.Max(maxDescent, .Descent)
					Me.Width += .Width
				End With
				' The request for value, the suffix comment and the flag are laid out only for a
				' fully valid expression.
				If Me.lIsValid Then
					If (Me.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue) <> 0 Then
						With Me.atomRQV
							.Update()
							.Measure(g)
							maxAscent = Math.Max(maxAscent, .Ascent)
							maxDescent = Math.Max(maxDescent, .Descent)
							Me.Width += .Width
						End With
					End If
					If (Me.ExpressionDescriptor And MathExpressionDescriptorEnum.SuffixComment) <> 0 Then
						With DirectCast(Me.atomSuffixComment, AtomComment)
							f = Me.GetFont(0, FontContextEnum.Default)
							Me.atomSuffixComment.Measure(g)
							maxAscent = Math.Max(maxAscent, .Ascent)
							maxDescent = Math.Max(maxDescent, .Descent)
							' The suffix comment and the flag are each preceded by a gap of half
							' the line height of the base font.
							Me.Width = CSng(Me.Width + (.Width + f.Height * 0.5))
						End With
					End If
					If Me.lHasFlag AndAlso Me.lIsEvaluated Then
						f = Me.GetFont(0, FontContextEnum.Default)
						Dim flg As AtomText
						If Me.Value.ValueType = ValueTypeEnum.Number Then
							' The threshold is inclusive: with FlagPole 1, a value of 1 shows
							' FlagText0 and 1.02 shows FlagText1.
							If Me.Value.Number <= Me.lFlagPole Then
								flg = New AtomText(Me, Me.lFlagText0)
							Else
								flg = New AtomText(Me, Me.lFlagText1)
							End If
						Else
							' A non-numeric result shows a fixed notice instead of either flag
							' text.
							flg = New AtomText(Me, "(result not a number)")
						End If
						Me.atomFlag = flg
						flg.Measure(g)
						maxAscent = Math.Max(maxAscent, flg.Ascent)
						maxDescent = Math.Max(maxDescent, flg.Descent)
						Me.Width = CSng(Me.Width + (flg.Width + f.Height * 0.5))
					End If
				End If
				' Text after the last valid character is measured as plain text; when the last
				' valid character is the final one, the remainder is empty.
				If 0 <= Me.indexLastValidChar AndAlso Me.indexLastValidChar < Me.lInputString.Length Then
					f = Me.GetFont(0, FontContextEnum.Default)
					With g.MeasureString(Me.lInputString.Substring(Me.indexLastValidChar + 1), f, 0, MathExpression.lStringFormat)
						maxAscent = Math.Max(maxAscent, TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top))
						maxDescent = Math.Max(maxDescent, TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Bottom))
						Me.Width += .Width
					End With
				End If
				Me.lAscent = maxAscent
				Me.Height = maxAscent + maxDescent
			ElseIf (Me.lExpressionDescriptor And (MathExpressionDescriptorEnum.SuffixComment)) > 0 AndAlso Me.atomSuffixComment.charRng.StartIndex = 2 Then
				Me.atomSuffixComment.Measure(g)
				Me.lSize = Me.atomSuffixComment.Size
				Me.lAscent = Me.atomSuffixComment.Ascent
			Else
				' Any other invalid input is measured as a whole, as plain text.
				Dim f As Font = Me.GetFont(0, FontContextEnum.Default)
				Me.lSize = g.MeasureString(Me.InputString, f, 0, MathExpression.lStringFormat)
				Me.lAscent = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top)
			End If
			Me.isLayoutUpdated = True
			Me.isLayingout = False
			' Character layouts saved earlier no longer match the new layout.
			Me.lIsLayoutSaved = False
		End Sub

		''' <summary>Sets the current font and font size for rendering.</summary>
		''' <param name="family">Represents the font family.</param>
		''' <param name="size">Represents the font size.</param>
		Public Sub SetFont(family As FontFamily, size As Single) Implements IExpression.SetFont
			' The family is compared by reference, so an equal but distinct FontFamily instance
			' still causes a relayout.
			If size = Me.lFontSize AndAlso family Is Me.lFontFamily Then Exit Sub
			Me.lFontFamily = family
			Me.lFontSize = size
			' Pen width scales with font size: size 12 gives 0.4, the initial width.
			Me.pen.Width = Me.lFontSize / 30
			InvalidateLayout(Me)
		End Sub

		''' <summary>Translates the layout of the specified parent expression (not including subexpressions
		''' which must be done as part of a <see cref="MathExpression.Layout" />) by the specified point.</summary>
		''' <param name="mx">Represents the parent math expression of which the character details' location must be translated.</param>
		''' <param name="v">Represents the vector by which the character details should be translated.</param>
		Public Overloads Shared Sub TranslateCharLayouts(mx As MathExpression, v As PointF)
			Dim charLayout As RectangleF 'Holds the current char layout rectangle.
			' Only saved character layouts are shifted; unsaved ones are rebuilt from scratch.
			If Not mx.lIsLayoutSaved Then Exit Sub
			For i = 0 To mx.charLayouts.Length - 1
				' RectangleF is a structure, so the copy is changed and then written back.
				charLayout = mx.charLayouts(i)
				charLayout.X += v.X
				charLayout.Y += v.Y
				mx.charLayouts(i) = charLayout
			Next
		End Sub

		''' <summary>Closes a date atom and adds it to the atoms list.</summary>
		''' <param name="mx">Represents the parent expression of the date atom.</param>
		''' <param name="prevCharIndex">Represents the index between the start of the current symbol (exclusive) and the previous character (inclusive).</param>
		''' <param name="currentCharIndex">Represents the index of the current character (inclusive).</param>
		''' <param name="currentSymbol">Represents the symbol/operator string to be processed</param>
		''' <returns></returns>
		Private Shared Function CloseDateAtom(ByRef mx As MathExpression, ByRef prevCharIndex As Integer,
		 ByRef currentCharIndex As Integer, ByRef currentSymbol As String) As Boolean

			Dim ad As AtomDate = Nothing
			If currentSymbol = "" Then
				mx.lValidationLog = "Blank date string cannot be parsed."
				Return False
			End If
			' currentSymbol is emptied before the atom is added, ready for the next token.
			If AtomDate.TryParse(mx, currentSymbol, ad) Then
				currentSymbol = ""
				Return mx.atoms.TryAdd(ad, prevCharIndex, currentCharIndex, mx.lValidationLog)
			Else
				mx.lValidationLog = "Could not parse date string '" & currentSymbol & "'."
				Return False
			End If
		End Function

		''' <summary>Closes a number atom and adds it to the atoms list.</summary>
		''' <param name="mx">Represents the parent expression of the number atom.</param>
		''' <param name="prevCharIndex">Represents the index between the start of the current symbol (exclusive) and the previous character (inclusive).</param>
		''' <param name="currentCharIndex">Represents the index of the current character (inclusive).</param>
		''' <param name="currentSymbol">Represents the symbol/operator string to be processed</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Shared Function CloseNumberAtom(ByRef mx As MathExpression, ByRef prevCharIndex As Integer, ByRef currentCharIndex As Integer,
		 ByRef currentSymbol As String) As Boolean
			Dim an As AtomNumber = Nothing
			If AtomNumber.TryParse(mx, currentSymbol, an) Then
				currentSymbol = ""
				Return mx.atoms.TryAdd(an, prevCharIndex, currentCharIndex, mx.lValidationLog)
			Else
				mx.lValidationLog = "Could not parse '" & currentSymbol & "' to a number."
				Return False
			End If
		End Function

		''' <summary>Closes a symbol atom and adds it to the atoms list.</summary>
		''' <param name="mx">Represents the parent expression of the symbol atom.</param>
		''' <param name="currentAtomType">Represents the current atom type (which can change due to false positive conditions).</param>
		''' <param name="prevCharIndex">Represents the index between the start of the current symbol (exclusive) and the previous character (inclusive).</param>
		''' <param name="currentCharIndex">Represents the index of the current character (inclusive).</param>
		''' <param name="currentSymbol">Represents the symbol/operator string to be processed</param>
		''' <returns></returns>
		Private Shared Function CloseSymbolAtom(ByRef mx As MathExpression, ByRef currentAtomType As AtomTypeEnum,
		 ByRef prevCharIndex As Integer, ByRef currentCharIndex As Integer, ByRef currentSymbol As String) As Boolean
			Dim newAtom As Atom = Nothing
			Dim symbolName As String
			Dim sd As SymbolDefinition
			Dim sdName As String
			Dim booleanAtom = DirectCast(newAtom, AtomBoolean)
			' Boolean literals are recognised before any symbol lookup, so a symbol cannot shadow
			' them.
			If AtomBoolean.TryParse(mx, currentSymbol, booleanAtom) Then
				newAtom = booleanAtom
				currentAtomType = AtomTypeEnum.Boolean
			Else
				newAtom = booleanAtom
				symbolName = currentSymbol
				' A leading minus is ignored for lookup but kept in the atom's text: "-x" is
				' looked up as "x".
				If symbolName.StartsWith("-") Then symbolName = symbolName.Substring(1)
				sd = DiscernSymbol(mx, symbolName)
				' A name that is unknown, unassigned, not evaluable, or the symbol this expression
				' itself assigns is classified by its text: function name first, then units,
				' otherwise a plain symbol.
				If sd Is Nothing OrElse sd.AssigningExpression Is mx OrElse sd.AssignmentType = SymbolAssignmentTypeEnum.None _
				 OrElse sd.AssignmentType = SymbolAssignmentTypeEnum.NotEvaluable Then
					If FunctionManager.IsSymbolFunction(symbolName) Then
						newAtom = New AtomFunction(mx, currentSymbol)
						currentAtomType = AtomTypeEnum.Function
					Else
						Dim unitsAtom = DirectCast(newAtom, AtomUnits)
						Dim isUnits As Boolean = AtomUnits.TryParse(mx, currentSymbol, unitsAtom)
						newAtom = unitsAtom
						If isUnits Then
							currentAtomType = AtomTypeEnum.Units
						Else
							newAtom = Nothing
						End If
					End If
				Else
					' A known symbol assigned by a functional expression becomes a function atom
					' bound to that expression. Any other assigned symbol stays a symbol atom, so
					' a defined symbol takes priority over units of the same name.
					If sd.AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression Then
						newAtom = New AtomFunction(mx, currentSymbol, DirectCast(sd.AssigningExpression, MathExpression))
						currentAtomType = AtomTypeEnum.Function
					Else
						newAtom = Nothing
					End If
				End If
			End If
			' Whatever was not classified above becomes a symbol atom.
			If newAtom Is Nothing Then
				sdName = currentSymbol
				newAtom = New AtomSymbol(mx, sdName)
				currentAtomType = AtomTypeEnum.Symbol
			End If
			currentSymbol = ""
			Return mx.atoms.TryAdd(newAtom, prevCharIndex, currentCharIndex, mx.lValidationLog)
		End Function

		''' <summary>Closes a text atom and adds it to the atoms list.</summary>
		''' <param name="mx">Represents the parent expression of the text atom.</param>
		''' <param name="prevCharIndex">Represents the index between the start of the current symbol (exclusive) and the previous character (inclusive).</param>
		''' <param name="currentCharIndex">Represents the index of the current character (inclusive).</param>
		''' <param name="currentSymbol">Represents the symbol/operator string to be processed</param>
		''' <returns></returns>
		Private Shared Function CloseTextAtom(ByRef mx As MathExpression, ByRef prevCharIndex As Integer, ByRef currentCharIndex As Integer, ByRef currentSymbol As String) As Boolean

			If currentSymbol = "" Then
				mx.lValidationLog = "Blank text not allowed."
				Return False
			End If
			Dim at As New AtomText(mx, currentSymbol) 'Holds newly created text atom.

			currentSymbol = ""
			Return mx.atoms.TryAdd(at, prevCharIndex, currentCharIndex, mx.lValidationLog)

		End Function

		''' <summary>Discerns whether the current atoms validly constitute an assignment expression.</summary>
		''' <param name="mx">Represents the owner expression whether valid function syntax occurs.</param>
		''' <returns>Returns an expression descriptor enumeration value resolving to either the
		''' <see cref="MathExpressionDescriptorEnum.Assignment">Assignment</see> member,
		''' <see cref="MathExpressionDescriptorEnum.Function">Function</see> member, or
		''' <see cref="MathExpressionDescriptorEnum.None">None</see>.</returns>
		Private Shared Function DiscernAssignmentType(mx As MathExpression) As MathExpressionDescriptorEnum

			' Already handled:
			If (mx.lExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then Return MathExpressionDescriptorEnum.None

			' Disallow compound atom (as first atom) like Ta.Co = ...
			Dim atomLast As Atom = mx.atoms(0)
			Dim atomType As AtomTypeEnum = atomLast.AtomType
			' Only the first atom can be the name, and a compound name with a period can be
			' neither assigned nor defined.
			If atomLast.Symbol.Contains(".") Then Return MathExpressionDescriptorEnum.None

			' Is there only one type, symbol/function/units?  If so, call it an assignment.
			If mx.atoms.Count = 1 Then
				' A lone symbol, units or function atom counts as an assignment target.
				If atomLast.AtomType = AtomTypeEnum.Symbol OrElse atomLast.AtomType = AtomTypeEnum.Units OrElse atomLast.AtomType = AtomTypeEnum.Function Then _
				 Return MathExpressionDescriptorEnum.Assignment
			End If

			' A function definition needs at least a name and a pair of parentheses: "f()" gives
			' three atoms.
			If mx.atoms.Count < 3 Then Return MathExpressionDescriptorEnum.None
			Select Case atomType ' must have at least 3 atoms to be definition: "f(x) = ..."
				Case AtomTypeEnum.Function
				Case AtomTypeEnum.Symbol
				Case AtomTypeEnum.Units
				Case Else
					Return MathExpressionDescriptorEnum.None
			End Select
			Dim ao As AtomOperator 'Holds a reference to an operator atom.
			Dim i = 1 'Hold the index of the current atom.
			' A times-implied operator may sit between the name and the parenthesis, because
			' PropagateAtom inserts one when the name was read as a symbol or units. Any other
			' operator rules out a definition.
			If mx.atoms(i).AtomType = AtomTypeEnum.Operator Then
				ao = DirectCast(mx.atoms(i), AtomOperator)
				If ao.OperatorType <> OperatorTypeEnum.TimesImplied Then Return MathExpressionDescriptorEnum.None
				i += 1
			End If
			If mx.atoms(i).AtomType <> AtomTypeEnum.LeftParen Then Return MathExpressionDescriptorEnum.None
			If mx.atoms.Last.AtomType <> AtomTypeEnum.RightParen Then Return MathExpressionDescriptorEnum.None
			i += 1
			' Inside the parentheses, names and commas must alternate, and startFlag fixes which
			' parity holds names. For "f(x,y)" the name x is at index 2, so even indexes must be
			' names and odd ones commas. With an implied operator after the name, the first
			' argument is at index 3 and the parity flips.
			Dim startFlag = i Mod 2

			For j = i To mx.atoms.Count - 2
				atomType = mx.atoms(j).AtomType
				If j Mod 2 = startFlag Then
					If atomType <> AtomTypeEnum.Symbol AndAlso atomType <> AtomTypeEnum.Function AndAlso
				   atomType <> AtomTypeEnum.Units Then Return MathExpressionDescriptorEnum.None
				Else
					If atomType <> AtomTypeEnum.Operator Then Return MathExpressionDescriptorEnum.None
					ao = DirectCast(mx.atoms(j), AtomOperator)
					If ao.OperatorType <> OperatorTypeEnum.Comma Then Return MathExpressionDescriptorEnum.None
				End If
			Next
			' Empty parentheses leave the loop unrun and also count as a function definition.
			Return MathExpressionDescriptorEnum.Function
		End Function

		''' <summary>Discerns the symbol definition from a current symbol string possibly being part of a compound
		''' symbol key.</summary>
		''' <param name="mx">Supplies the current expression context.</param>
		''' <param name="currentSymbol"></param>
		''' <returns>Returns the symbol definition discerned from a simple or compound string or nothing if
		''' the symbol isn't present in the list.</returns>
		Private Shared Function DiscernSymbol(mx As MathExpression,
		  ByRef currentSymbol As String) As SymbolDefinition
			' Function argument names take priority over system symbols of the same name.
			If mx.functionArgSymbolDefinitions.ContainsKey(currentSymbol) Then Return mx.functionArgSymbolDefinitions(currentSymbol)
			If mx.lExpressionSystem Is Nothing Then Return Nothing
			If mx.lExpressionSystem.HasSymbol(currentSymbol) Then Return mx.lExpressionSystem.GetSymbolDefinition(currentSymbol)
			Return Nothing
		End Function

		''' <summary>Accumulates the characters of the current atom from the input string, validates it against the
		''' previous atom, and adds it to the atoms list.</summary>
		''' <param name="mx">Represents the owner expression being parsed and displayed in the expression editor.</param>
		''' <param name="inputStr">Represents the string input by the user which is parsed into the atoms list.</param>
		''' <param name="prevCharIndex">Represents the index between the start of the current symbol (exclusive) and the previous character (inclusive).</param>
		''' <param name="currentCharIndex">Represents the index of the current character (inclusive).</param>
		''' <param name="currentSymbol">Represents the symbol/operator string to be processed</param>
		''' <param name="prevAtomType">Represents the type of the previously parsed atom</param>
		''' <param name="currentAtomType">Represents the current atom type (which can change due to false positive conditions).</param>
		''' <returns></returns>
		Private Shared Function PropagateAtom(ByRef mx As MathExpression, ByRef inputStr As String,
		 ByRef prevCharIndex As Integer, ByRef currentCharIndex As Integer, ByRef currentSymbol As String,
		 ByRef prevAtomType As AtomTypeEnum, ByRef currentAtomType As AtomTypeEnum,
		 ByRef leftParenIsFunction As List(Of Boolean), ByRef funcInfos As List(Of FuncInfo), ByRef funcArgIndices As List(Of Integer),
		 ByRef currentFunc As FuncInfo, ByRef currentFuncArgIndex As Integer) As Boolean
			Dim newAtom As Atom = Nothing ' Holds newly created atom.
			Dim c As Char
			Dim ac As AtomTypeEnum


			Select Case prevAtomType 'Modify char accumulation if necessary based on previous atom type.
				Case AtomTypeEnum.Function
					' A function name not followed by "(" is demoted to a symbol atom over the
					' same characters, so a name still being typed is not left as a function
					' without arguments.
					If currentAtomType <> AtomTypeEnum.LeftParen Then
						Dim lastFunctionAtom = DirectCast(mx.atoms.Last, AtomFunction)
						mx.atoms.Remove(lastFunctionAtom)

						' Use symbol atom if user is typing:
						Dim symbolAtom As New AtomSymbol(mx, lastFunctionAtom.Symbol)
						If Not mx.atoms.TryAdd(symbolAtom, lastFunctionAtom.charRng.StartIndex, lastFunctionAtom.charRng.EndIndex, mx.lValidationLog) Then Return False
						prevAtomType = AtomTypeEnum.Symbol
					End If

				Case AtomTypeEnum.Number
					' A number directly followed by a symbol, "(" or "[" gets an implied
					' multiplication: "2x" is read as 2 times x.
					If currentAtomType = AtomTypeEnum.Symbol OrElse currentAtomType = AtomTypeEnum.LeftParen _
				 OrElse currentAtomType = AtomTypeEnum.LeftBracket Then
						If Not mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.TimesImplied), prevCharIndex, currentCharIndex,
					   mx.lValidationLog) Then Return False
						prevAtomType = AtomTypeEnum.Operator
					End If
				Case AtomTypeEnum.LeftParen, AtomTypeEnum.LeftBracket ' special design for that which follows a left parenthesis or bracket
					' Empty parentheses or brackets are accepted only right after a built-in
					' function that has a zero-argument overload; a user-defined function cannot
					' be called this way.
					If currentAtomType = AtomTypeEnum.RightParen OrElse currentAtomType = AtomTypeEnum.RightBracket Then
						' Need a function atom or else something to specify ( ) or [ ] --> check previous is function.
						Dim aLastIndex = mx.atoms.Count
						If aLastIndex < 2 OrElse mx.atoms(aLastIndex - 2).AtomType <> AtomTypeEnum.Function Then
							mx.lValidationLog = "Left parenthesis or bracket followed immediately by right parenthesis or bracket."
							Return False
						Else
							' But might be a user defined function with no args too...
							Dim afl = DirectCast(mx.atoms.Item(aLastIndex - 2), AtomFunction)
							If afl.IsDefinedByExpression Then
								mx.lValidationLog = "Left parenthesis or bracket followed immediately by right parenthesis or bracket."
								Return False
							ElseIf FunctionManager.FunctionCollection.GetFunctionMetadata(afl.Symbol, 0) Is Nothing Then
								mx.lValidationLog = "Left parenthesis or bracket followed immediately by right parenthesis or bracket."
								Return False
							End If
						End If
					ElseIf currentAtomType = AtomTypeEnum.Operator Then
						' Only a sign may directly follow an opening parenthesis or bracket, as in
						' "(-x)".
						If currentSymbol <> "-" AndAlso currentSymbol <> "+" Then
							mx.lValidationLog = "Left parenthesis or bracket followed by an operator."
							Return False
						End If
					ElseIf Not Atom.IsOperable(currentAtomType, False) Then
						mx.lValidationLog = "Left parenthesis or bracket not valid with '" & currentAtomType.ToString & "'."
						Return False
					End If
				Case AtomTypeEnum.RightParen, AtomTypeEnum.RightBracket ' special design for that which follows a right parenthesis or bracket
					' ...follows right parenthesis. Must be followed by an operator or right paren/bracket, else assume multiplication
					' example: insert times-implied between the following expression next chars:
					'      "(x+1)(3x-5)"    prevchar = ")", currChar = "("
					'      "(x+1)[3x-5]"   same
					'      "[x+1](3x-5)"   same
					'      "(x+1)x'y"        prevchar = ")",  currChar = "x"
					'      "(x+1)5.2x'y"     prevchar = ")",  currChar = "5"
					' example: do NOT insert "times-implied" between the following input chars
					'      "(x+1)*(x+5)"   prevchar = ")", currchar = "*"
					'      "(x+1)+(x+5)"   prevchar = ")", currchar = "+"
					'      "(x+1)^(x+5)"   prevchar = ")", currchar = "^"
					'      "(x+1)/(x+5)"   prevchar = ")", currchar = "/"
					If Atom.IsOperable(currentAtomType, False) Then
						If Not mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.TimesImplied), prevCharIndex, currentCharIndex,
					   mx.lValidationLog) Then Return False
						prevAtomType = AtomTypeEnum.Operator
					End If
				Case AtomTypeEnum.Operator
					If currentAtomType = AtomTypeEnum.Operator Then
						' More than one operator in a row:
						If currentSymbol <> "-" AndAlso currentSymbol <> "+" Then
							mx.lValidationLog = "Operator followed by another operator."
							Return False
						End If
					ElseIf currentAtomType = AtomTypeEnum.RightParen OrElse currentAtomType = AtomTypeEnum.RightBracket Then
						' Need right operand
						mx.lValidationLog = "Operator followed by right parenthesis or bracket."
						Return False
					ElseIf Not Atom.IsOperable(currentAtomType, False) Then
						mx.lValidationLog = "Operator not valid with '" & currentAtomType.ToString & "'."
						Return False
					End If
				Case AtomTypeEnum.RequestForValue
					' The request for value atom follows the same rules as an operator.
					If currentAtomType = AtomTypeEnum.Operator Then
						' More than one operator in a row:
						If currentSymbol <> "-" AndAlso currentSymbol <> "+" Then
							mx.lValidationLog = "Request for value operator followed by another operator."
							Return False
						End If
					ElseIf currentAtomType = AtomTypeEnum.RightParen OrElse currentAtomType = AtomTypeEnum.RightBracket Then
						' Need right operand
						mx.lValidationLog = "Request for value operator followed by right parenthesis or bracket."
						Return False
					ElseIf Not Atom.IsOperable(currentAtomType, False) Then
						mx.lValidationLog = "Request for value operator not valid with '" & currentAtomType.ToString & "'."
						Return False
					End If
				Case Else
			End Select

			' Two operands in a row without an operator are rejected. The cases above have already
			' inserted implied multiplication where it applies, and set prevAtomType to Operator
			' when they did.
			If prevAtomType <> AtomTypeEnum.Operator AndAlso Atom.IsOperable(prevAtomType, True) AndAlso
		   currentAtomType <> AtomTypeEnum.Operator AndAlso currentAtomType <> AtomTypeEnum.LeftParen AndAlso
		   currentAtomType <> AtomTypeEnum.LeftBracketCurly AndAlso
		   currentAtomType <> AtomTypeEnum.LeftBracket AndAlso currentAtomType <> AtomTypeEnum.RightParen AndAlso
		   currentAtomType <> AtomTypeEnum.RightBracket Then
				mx.lValidationLog = "Operand not followed by an operator, parenthesis, or bracket."
				Return False
			End If

			Dim s As String ' Holds an error message that is not needed.
			Dim atomCurlyPrev As Atom ' Holds the previous atom before the left curly bracket.
			Dim charCompound As CharacterRange ' Holds the character range of the compound variable name.
			Dim atomSubscriptSymbol As AtomSymbol ' Holds the atom symbol which is to be a subscript
			Dim c1 As Char ' Holds the character following "E" if any.
			Dim c2 As Char ' Holds a second character following "E" if any.
			Select Case currentAtomType
				Case AtomTypeEnum.Date
					currentCharIndex += 1
					' Everything up to the closing '#' belongs to the date; reaching the end of
					' input first is an error.
					Do
						If currentCharIndex = inputStr.Length Then
							mx.lValidationLog = "Input string ends with unmatched hash '#' (date) marks."
							Return False
						End If
						c = inputStr.Chars(currentCharIndex)
						currentSymbol &= c
						If c = "#"c Then Return CloseDateAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
						currentCharIndex += 1
					Loop
				Case AtomTypeEnum.LeftParen
					Dim leftParenAtom = DirectCast(newAtom, AtomLeftParen)
					Dim isLeftParen As Boolean = AtomLeftParen.TryParse(mx, currentSymbol, leftParenAtom)
					newAtom = leftParenAtom
					If isLeftParen Then
						' Below corrects the left paren assumption:
						If prevAtomType = AtomTypeEnum.Units AndAlso
					   FunctionManager.FunctionCollection.ContainsKey(mx.atoms.Last.Symbol) Then
							Dim atomB As Atom = mx.atoms.Last
							mx.atoms.Remove(atomB)
							prevCharIndex = atomB.charRng.StartIndex
							currentCharIndex = atomB.charRng.EndIndex
							Dim errMsg As String = "" ' Holds an invalid error message we don't need.
							mx.atoms.TryAdd(New AtomFunction(mx, atomB.Symbol), prevCharIndex, currentCharIndex, errMsg)
						ElseIf prevAtomType <> AtomTypeEnum.Function AndAlso Atom.IsOperable(prevAtomType, True) Then
							If Not mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.TimesImplied), prevCharIndex, currentCharIndex,
						   mx.lValidationLog) Then Return False
						End If
						currentSymbol = ""
						Return mx.atoms.TryAdd(newAtom, prevCharIndex, currentCharIndex, mx.lValidationLog)
					Else
						mx.lValidationLog = "Could not parse '" & currentSymbol & "' to a left parenthesis."
						Return False
					End If
				Case AtomTypeEnum.LeftBracket
					Dim leftBracketAtom = DirectCast(newAtom, AtomLeftBracket)
					Dim isLeftBracket As Boolean = AtomLeftBracket.TryParse(mx, currentSymbol, leftBracketAtom)
					newAtom = leftBracketAtom
					If isLeftBracket Then
						' An operand before "[" gets an implied multiplication.
						If Atom.IsOperable(prevAtomType, True) Then
							If Not mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.TimesImplied), prevCharIndex, currentCharIndex,
						   mx.lValidationLog) Then Return False
						End If
						currentSymbol = ""
						Return mx.atoms.TryAdd(newAtom, prevCharIndex, currentCharIndex, mx.lValidationLog)
					Else
						mx.lValidationLog = "Could not parse '" & currentSymbol & "' to a left bracket."
						Return False
					End If
				Case AtomTypeEnum.LeftBracketCurly
					Select Case prevAtomType
						Case AtomTypeEnum.Symbol, AtomTypeEnum.Function, AtomTypeEnum.Units
							' Change the last atom into a "sub" function of the symbol and its subscript:
							' "x_2" --> sub(x, 2)
							atomCurlyPrev = mx.atoms.Last
							charCompound = atomCurlyPrev.charRng
							' The base atom is replaced by the atoms of "sub(" base ",", so the
							' subscript that follows becomes the second argument of sub. Function
							' and units atoms become plain symbols when used as the base.
							mx.atoms.Remove(atomCurlyPrev)
							Select Case atomCurlyPrev.AtomType
								Case AtomTypeEnum.Function, AtomTypeEnum.Units
									atomSubscriptSymbol = New AtomSymbol(mx, atomCurlyPrev.Symbol)
								Case Else
									atomSubscriptSymbol = DirectCast(atomCurlyPrev, AtomSymbol)
							End Select
							s = "" ' Holds an invalid error message we don't need.
							mx.atoms.TryAdd(New AtomFunction(mx, "sub"), prevCharIndex, currentCharIndex, s)
							' In editing mode, the function and argument tracking is stepped
							' through the inserted function name and parenthesis so that it
							' matches the atoms just added.
							If mx.lIsUserEditing Then
								currentAtomType = AtomTypeEnum.Function
								SetFunctionInfo(mx, currentSymbol, currentAtomType, prevAtomType, leftParenIsFunction, funcInfos, funcArgIndices,
							   currentFunc, currentFuncArgIndex)
								mx.atomWordCharRanges.Last.funcInfo = currentFunc
								prevAtomType = AtomTypeEnum.Function
								currentAtomType = AtomTypeEnum.LeftParen
								SetFunctionInfo(mx, currentSymbol, currentAtomType, prevAtomType, leftParenIsFunction, funcInfos, funcArgIndices,
							   currentFunc, currentFuncArgIndex)
							End If
							mx.atoms.TryAdd(New AtomLeftParen(mx, False), prevCharIndex, currentCharIndex, s)
							If Not mx.atoms.TryAdd(atomSubscriptSymbol, prevCharIndex, currentCharIndex, s) Then
								mx.lValidationLog = "Could not parse '" & atomSubscriptSymbol.Symbol & "' to a symbol."
								Return False
							End If
							' An operator comma needs to be added now.
							atomSubscriptSymbol.charRng = charCompound
							If mx.lIsUserEditing Then
								prevAtomType = AtomTypeEnum.LeftParen
								currentAtomType = AtomTypeEnum.Symbol
								SetFunctionInfo(mx, currentSymbol, currentAtomType, prevAtomType, leftParenIsFunction, funcInfos, funcArgIndices,
							   currentFunc, currentFuncArgIndex)
							End If
							mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.Comma), prevCharIndex, currentCharIndex, s)
							' The caller sees a comma as the last atom, so the subscript is parsed
							' as a following operand.
							prevAtomType = AtomTypeEnum.Symbol
							currentAtomType = AtomTypeEnum.Operator
							currentSymbol = ""
							Return True
						Case Else
							mx.lValidationLog = "Subscript symbol (" & currentSymbol & ") not preceded by a symbol."
							Return False
					End Select
				Case AtomTypeEnum.RightParen
					' A ")" is refused while the innermost unclosed opener is a "[".
					If Not mx.atoms.AllowRightParen Then
						mx.lValidationLog = "Open left bracket(s) at character " & currentCharIndex.ToString &
						  ": right parenthesis not allowed."
						Return False
					End If
					Dim rightParenAtom = DirectCast(newAtom, AtomRightParen)
					Dim isRightParen As Boolean = AtomRightParen.TryParse(mx, currentSymbol, rightParenAtom)
					newAtom = rightParenAtom
					If isRightParen Then
						currentSymbol = ""
						Return mx.atoms.TryAdd(newAtom, prevCharIndex, currentCharIndex, mx.lValidationLog)
					Else
						mx.lValidationLog = "Could not parse '" & currentSymbol & "' to a right parenthesis."
						Return False
					End If
				Case AtomTypeEnum.RightBracket
					' A "]" is refused while the innermost unclosed opener is a "(".
					If Not mx.atoms.AllowRightBracket Then
						mx.lValidationLog = "Open left parenthesis(es) at character " & currentCharIndex.ToString &
						": right bracket not allowed."
						Return False
					End If
					Dim rightBracketAtom = DirectCast(newAtom, AtomRightBracket)
					Dim isRightBracket As Boolean = AtomRightBracket.TryParse(mx, currentSymbol, rightBracketAtom)
					newAtom = rightBracketAtom
					If isRightBracket Then
						currentSymbol = ""
						Return mx.atoms.TryAdd(newAtom, prevCharIndex, currentCharIndex, mx.lValidationLog)
					Else
						mx.lValidationLog = "Could not parse '" & currentSymbol & "' to a right bracket."
						Return False
					End If
				Case AtomTypeEnum.Operator
					currentCharIndex += 1
					Do
						If currentCharIndex = inputStr.Length Then
							' currentCharIndex is left on the last character of the atom, which is
							' the inclusive end index the closer expects.
							currentCharIndex -= 1
							Return CloseOperatorAtom(mx, prevCharIndex, currentCharIndex, currentSymbol, prevAtomType, currentAtomType)
						End If
						c = inputStr.Chars(currentCharIndex)
						ac = Atom.GetAtomType(c)
						If ac = AtomTypeEnum.Illegal Then
							mx.lValidationLog = "Illegal character'" & c & "'."
							Return False
						End If
						' Operator characters are taken greedily while the longer text is still a
						' known operator: ">" followed by "=" gives ">=".
						If ac = AtomTypeEnum.Operator AndAlso AtomOperator.GetOperatorType(currentSymbol & c) <> OperatorTypeEnum.None Then
							currentSymbol &= c
							currentCharIndex += 1
						Else
							currentCharIndex -= 1
							Return CloseOperatorAtom(mx, prevCharIndex, currentCharIndex, currentSymbol, prevAtomType, currentAtomType)
						End If
					Loop
				Case AtomTypeEnum.Number
					currentCharIndex += 1
					Do
						If currentCharIndex = inputStr.Length Then
							currentCharIndex -= 1
							Return CloseNumberAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
						End If
						c = inputStr.Chars(currentCharIndex)
						' Spaces inside a number are skipped: "1 000" is read as "1000".
						If c = " " Then
							currentCharIndex += 1
							Continue Do
						End If
						ac = Atom.GetAtomType(c)
						If ac = AtomTypeEnum.Illegal Then
							mx.lValidationLog = "Illegal character'" & c & "'."
							Return False
						End If
						If currentAtomType = ac Then
							currentSymbol &= c
							currentCharIndex += 1
						ElseIf c = "E" Then
							' In scientific format, E is used to denote an
							' exponentiated power of 10 (for example 5.3E+12).
							If currentCharIndex + 1 < inputStr.Length Then c1 = inputStr.Chars(currentCharIndex + 1)
							If currentCharIndex + 2 < inputStr.Length Then c2 = inputStr.Chars(currentCharIndex + 2)
							' An E followed by a digit or period continues as an exponent, as in
							' "5E3". "E+" always continues, while "E-" continues only when a digit
							' or period follows, as in "5.3E+12" or "2E-4". Otherwise E ends the
							' number and is read as the next token.
							If ".0123456789".Contains(c1) Then
								currentSymbol &= c & c1
								currentCharIndex += 2
								Do While currentCharIndex < inputStr.Length AndAlso
							   ".0123456789".Contains(inputStr.Chars(currentCharIndex))
									currentSymbol &= inputStr.Chars(currentCharIndex)
									currentCharIndex += 1
								Loop
								' Go Back one char and close atom:
								currentCharIndex -= 1
								Return CloseNumberAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
							ElseIf c1 = "+" OrElse (c1 = "-" AndAlso ".0123456789".Contains(c2)) Then
								currentSymbol &= c & c1 & c2
								currentCharIndex += 3
								Do While currentCharIndex < inputStr.Length AndAlso
							   ".0123456789".Contains(inputStr.Chars(currentCharIndex))
									currentSymbol &= inputStr.Chars(currentCharIndex)
									currentCharIndex += 1
								Loop
								' Go Back one char and close atom:
								currentCharIndex -= 1
								Return CloseNumberAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
							Else
								currentCharIndex -= 1
								Return CloseNumberAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
							End If
						Else
							currentCharIndex -= 1
							Return CloseNumberAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
						End If
					Loop
				Case AtomTypeEnum.Text
					currentCharIndex += 1
					Do
						If currentCharIndex = inputStr.Length Then
							mx.lValidationLog = "Input string ends with unmatched quotation marks."
							Return False
						End If
						c = inputStr.Chars(currentCharIndex)
						currentSymbol &= c
						currentCharIndex += 1
						' A doubled quote inside text does not end it, and both quote characters
						' stay in the text: "a""b" is one text atom.
						If c = """"c Then
							If currentCharIndex = inputStr.Length OrElse inputStr.Chars(currentCharIndex) <> """"c Then
								currentCharIndex -= 1
								Return CloseTextAtom(mx, prevCharIndex, currentCharIndex, currentSymbol)
							Else
								currentSymbol &= c
								currentCharIndex += 1
							End If
						End If
					Loop
				Case AtomTypeEnum.Symbol
					currentCharIndex += 1
					Do
						If currentCharIndex = inputStr.Length Then
							currentCharIndex -= 1
							Return CloseSymbolAtom(mx, currentAtomType, prevCharIndex, currentCharIndex, currentSymbol)
						End If
						c = inputStr.Chars(currentCharIndex)
						' Spaces inside a symbol are skipped and not kept in its name.
						If c = " " Then
							currentCharIndex += 1
							Continue Do
						End If
						ac = Atom.GetAtomType(c)
						If ac = AtomTypeEnum.Illegal Then
							mx.lValidationLog = "Illegal character'" & c & "'."
							Return False
						End If
						If currentAtomType = ac Then
							currentSymbol &= c
							currentCharIndex += 1
						ElseIf ac = AtomTypeEnum.Number Then
							' To allow exponents in units and symbols, such as m^2 and m3, digits following
							' a symbol are accumulated unless the symbol is a currency unit.
							Dim u = Units.GetUnits(currentSymbol) 'Holds a possible units symbol match.
							' Digits continue a symbol, as in "m2" or "x1", except after a
							' currency unit. There the units atom is closed and an implied
							' multiplication inserted. Returning True with prevAtomType set to
							' Units leaves the digit to be read as the next number.
							If u IsNot Nothing AndAlso u.CompoundType = Units.CompoundTypeEnum.Currency Then
								currentCharIndex -= 1
								If CloseSymbolAtom(mx, currentAtomType, prevCharIndex, currentCharIndex, currentSymbol) Then
									mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.TimesImplied),
								 prevCharIndex, currentCharIndex, "")
									prevAtomType = AtomTypeEnum.Units
									currentAtomType = AtomTypeEnum.Operator
									Return True
								End If
							Else
								currentSymbol &= c
								currentCharIndex += 1
							End If
						Else
							currentCharIndex -= 1
							Return CloseSymbolAtom(mx, currentAtomType, prevCharIndex, currentCharIndex, currentSymbol)
						End If
					Loop
				Case Else
					Return False
			End Select
		End Function

		''' <summary>Modifies the function information within the expression as parsed by the atoms list.</summary>
		''' <param name="mx">Represents the owner math expression.</param>
		''' <param name="currentSymbol">A string beginning as "" serving as a container to accumulate characters returned to the atoms list.</param>
		''' <param name="currentAtomType">Represents the current atom type (which can change due to false positive conditions).</param>
		''' <param name="prevAtomType">Represents the type of the previously parsed atom</param>
		''' <param name="leftParenIsFunction"></param>
		''' <param name="funcInfos">Holds the list of function information all members of which have yet to be processed.</param>
		''' <param name="funcArgIndices"></param>
		''' <param name="currentFunc">Holds information about the current function yet to be processed.</param>
		''' <param name="currentFuncArgIndex">Holds the current argument index of the current function yet to be processed.</param>
		Private Shared Sub SetFunctionInfo(ByRef mx As MathExpression, ByRef currentSymbol As String, ByRef currentAtomType As AtomTypeEnum,
		 ByRef prevAtomType As AtomTypeEnum, ByRef leftParenIsFunction As List(Of Boolean), ByRef funcInfos As List(Of FuncInfo),
		 ByRef funcArgIndices As List(Of Integer), ByRef currentFunc As FuncInfo, ByRef currentFuncArgIndex As Integer)
			' A function name saves the enclosing function and its argument index, then starts a
			' new record with no arguments and index -1 until its "(" is seen.
			If currentAtomType = AtomTypeEnum.Function Then
				If currentFunc IsNot Nothing Then
					funcInfos.Add(currentFunc)
					funcArgIndices.Add(currentFuncArgIndex)
				End If
				currentFunc = New FuncInfo(mx.atoms.Last.Symbol)
				currentFunc.argCount = 0
				currentFuncArgIndex = -1
			ElseIf prevAtomType = AtomTypeEnum.Function AndAlso currentAtomType = AtomTypeEnum.LeftParen Then
				leftParenIsFunction.Add(True)
				currentFuncArgIndex = 0
				currentFunc.argCount = 1
			Else
				Dim aLast As Atom
				' Brackets are counted per function, so commas inside an array are not taken as
				' argument separators.
				If currentAtomType = AtomTypeEnum.LeftBracket Then
					If currentFunc IsNot Nothing Then currentFunc.leftBrackets += 1
				ElseIf currentAtomType = AtomTypeEnum.RightBracket Then
					If currentFunc IsNot Nothing Then currentFunc.leftBrackets -= 1
				ElseIf currentAtomType = AtomTypeEnum.LeftParen Then
					' Each "(" records whether it belongs to a function, and the matching ")" pops
					' that entry. For a function parenthesis, the pop also restores the enclosing
					' function and its argument index. In "f(a,g(b),c)", the ")" after b restores
					' f at index 1, and the comma before c then moves it to index 2 with three
					' arguments.
					leftParenIsFunction.Add(False)
				ElseIf currentAtomType = AtomTypeEnum.RightParen Then
					If leftParenIsFunction.Count > 0 Then
						If leftParenIsFunction.Pop Then
							If funcInfos.Count > 0 Then
								currentFunc = funcInfos.Pop
								currentFuncArgIndex = funcArgIndices.Pop
							Else
								currentFunc = Nothing
								currentFuncArgIndex = -1
							End If
						End If
					End If
				ElseIf currentFunc IsNot Nothing AndAlso mx.atoms.Count > 0 AndAlso currentFunc.leftBrackets = 0 Then
					aLast = mx.atoms.Last
					' The argument count grows on the token that follows a comma at bracket depth
					' 0, unless that token is a '+' or '-'.
					If aLast.AtomType = AtomTypeEnum.Operator AndAlso DirectCast(aLast, AtomOperator).OperatorType =
				   OperatorTypeEnum.Comma AndAlso currentSymbol <> "-" AndAlso currentSymbol <> "+" Then currentFunc.argCount += 1 : currentFuncArgIndex += 1
				End If
			End If
		End Sub

		''' <summary>Does the work of closing a <see cref="SubexpressionCompound" /> object in a partial parse
		''' of a math expression.</summary>
		''' <param name="mx">Represents the owner expression of the atoms list.</param>
		''' <param name="currentSubexpression">Represents the subexpression currently being considered.</param>
		''' <param name="oa">The current operator atom.</param>
		''' <param name="nextSubexpression">The next subexpression encountered.</param>
		''' <param name="subExpressionList">The list to which the next subexpression is to be added.</param>
		''' <param name="errorMessage">Represents any error message if the method is unsuccessful.</param>
		''' <returns>A boolean value specifying whether the subExpressionList is closed successfully or not.</returns>
		Private Shared Function CloseSubexpression(mx As MathExpression, ByRef currentSubexpression As SubexpressionCompound,
		 oa As AtomOperator, ByRef nextSubexpression As SubexpressionCompound,
		 ByRef subExpressionList As SubexpressionParenthetical, ByRef errorMessage As String) As Boolean


			' Powers and divisions attach the next operand to the current compound as its exponent
			' or denominator instead of appending it to the list.
			If oa.OperatorType = OperatorTypeEnum.PowerOf OrElse oa.OperatorType = OperatorTypeEnum.DividedBy Then
				' Determine the location of the exponent versus the reciprocal (as the denominator of the current subexpression).
				Dim sxc As SubexpressionCompound = nextSubexpression 'Holds the next subexpression to be added after the operator atom.
				Dim field As SubexpressionOperand.ComponentEnum 'Holds the component of the current subexpression to be assigned.
				Dim sxp As SubexpressionCompound 'Holds an operand field of the current subexpression.
				If oa.OperatorType = OperatorTypeEnum.PowerOf Then
					field = SubexpressionOperand.ComponentEnum.Exponent
					' Each exponent sits one level above its base; GetFont shrinks the font by
					' level.
					sxc.ExponentLevel = currentSubexpression.ExponentLevel + 1
				Else
					field = SubexpressionOperand.ComponentEnum.Denominator
				End If
				sxp = currentSubexpression(field)
				' When the field is already taken, as in "a/b/c" or "x^2^3", the existing content
				' is wrapped in an implied parenthetical (unless it already is one) and the new
				' operand is multiplied onto it. "a/b/c" gets denominator b times c, and "x^2^3"
				' gets exponent 2 times 3, that is 6.
				If sxp Is Nothing Then
					currentSubexpression(field) = sxc
				Else
					Dim newSubexpressionParenthetical As Boolean = True 'Holds a flag indicating whether a new parenthetical subexpression containing the original subexpression and assigned field is to be created.
					Dim spx As SubexpressionParenthetical = Nothing 'Holds the new parenthetical expression.
					Dim otInvoked As OperatorTypeEnum 'Holds the operator to be invoked by the next operator atom to be added to the expression.
					newSubexpressionParenthetical = True
					otInvoked = OperatorTypeEnum.TimesImplied
					If sxp.SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
						spx = DirectCast(sxp.BaseExpression, SubexpressionParenthetical)
						If spx.IsImplied Then newSubexpressionParenthetical = False
					End If
					If newSubexpressionParenthetical Then
						Dim newCompound As SubexpressionCompound
						spx = New SubexpressionParenthetical(mx, True, False)
						newCompound = New SubexpressionCompound(mx, spx)
						currentSubexpression(field) = newCompound
						spx.AddSubexpression(sxp)
					End If
					' The join uses Times before a number atom or an implied group, and
					' TimesImplied otherwise.
					If sxc.BaseExpression.GetType Is GetType(SubexpressionAtom) _
					 AndAlso DirectCast(sxc.BaseExpression, SubexpressionAtom).Atom.GetType Is
					 GetType(AtomNumber) Then
						otInvoked = OperatorTypeEnum.Times
					ElseIf sxc.BaseExpression.GetType Is GetType(SubexpressionParenthetical) Then
						Dim sxpm = DirectCast(sxc.BaseExpression, SubexpressionParenthetical)
						If sxpm.IsImplied Then otInvoked = OperatorTypeEnum.Times
					End If
					spx.AddSubexpression(New SubexpressionOperator(mx, New AtomOperator(mx, otInvoked)))
					spx.AddSubexpression(sxc)
				End If
			Else
				' Adjacent simple operands joined by multiplication are merged into one implied
				' parenthetical base. "2xy" thus becomes a single compound whose base holds 2, x
				' and y. The merge only applies when neither side already has an exponent or
				' denominator.
				If oa.OperatorType = OperatorTypeEnum.TimesImplied OrElse oa.OperatorType = OperatorTypeEnum.Times Then
					' Add the base of the next subexpression to the base of the current subexpression
					' if just an atom or implied parenthetical:
					If currentSubexpression.SubexpressionType = SubexpressionTypeEnum.Compound AndAlso
					   (currentSubexpression.BaseExpression.SubexpressionType = SubexpressionTypeEnum.Atom OrElse
						 (currentSubexpression.BaseExpression.SubexpressionType = SubexpressionTypeEnum.Parenthetical AndAlso
						 DirectCast(currentSubexpression.BaseExpression, SubexpressionParenthetical).IsImplied)) AndAlso
					   currentSubexpression.ExponentExpression Is Nothing AndAlso
					   currentSubexpression.DenominatorExpression Is Nothing AndAlso
					   nextSubexpression.SubexpressionType = SubexpressionTypeEnum.Compound AndAlso
					   nextSubexpression.BaseExpression.SubexpressionType = SubexpressionTypeEnum.Atom AndAlso
					   nextSubexpression.ExponentExpression Is Nothing AndAlso
					   nextSubexpression.DenominatorExpression Is Nothing Then
						' The atom is implied to be the compound base of only one subexpression:
						Dim xp As SubexpressionParenthetical 'Holds a reference to an expression.
						If currentSubexpression.BaseExpression.SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
							xp = DirectCast(currentSubexpression.BaseExpression, SubexpressionParenthetical)
						Else
							xp = New SubexpressionParenthetical(mx, True, False)
							xp.AddSubexpression(currentSubexpression.BaseExpression)
							currentSubexpression.BaseExpression = xp
						End If
						xp.AddSubexpression(New SubexpressionOperator(mx, oa))
						xp.AddSubexpression(nextSubexpression)
						Return True
					End If
				End If
				' Otherwise the operator and operand are appended, and the operand becomes the
				' current subexpression that later operators attach to.
				Dim atomSubexpression As New SubexpressionOperator(mx, oa)
				subExpressionList.AddSubexpression(atomSubexpression)
				subExpressionList.AddSubexpression(nextSubexpression)
				currentSubexpression = nextSubexpression
			End If
			Return True
		End Function

		''' <summary>Parses a matrix expression from the atoms list to be added to a subexpression list.</summary>
		''' <param name="mx">Represents the owner expression.</param>
		''' <param name="currentIndex">Represents an index in the atoms list which is incremented from its current value until it
		''' corresponds to a <see cref="AtomTypeEnum.RightBracket">right bracket atom type</see>.</param>
		''' <param name="returnExpression">Represents a matrix subexpression.</param>
		''' <param name="errorMessage">Represents a possible error message.</param>
		''' <returns>A boolean value indicating valid or invalid completion.</returns>
		Private Shared Function ParseArrayExpression(mx As MathExpression,
			 ByRef currentIndex As Integer, ByRef returnExpression As SubexpressionArray,
			 ByRef errorMessage As String) As Boolean

			Dim isInParens As Boolean = True 'Flag indicating that a left bracket has been discovered and a match to the right side is pending.
			Dim currentSubexpression As SubexpressionCompound 'Holds the subexpression currently being built within the array brackets.
			Dim currentPrecedence As OperatorPrecendenceEnum = OperatorPrecendenceEnum.None 'Holds the current precedence as the expression is compounded within the brackets.

			Dim lab As AtomLeftBracket = DirectCast(mx.atoms(currentIndex), AtomLeftBracket)

			' Fill in the return array subexpression:
			returnExpression = New SubexpressionArray(mx, lab.ImpliedNegative)
			returnExpression.lAtomLeft = lab
			currentSubexpression = Nothing
			currentPrecedence = OperatorPrecendenceEnum.None
			currentIndex += 1
			Do While isInParens
				Dim subExpressionList As SubexpressionParenthetical = returnExpression ' Array subexpression parsed.
				Dim isParsed As Boolean = ParsePropagating(mx, currentIndex, currentSubexpression,
				 currentPrecedence, isInParens, subExpressionList, errorMessage)
				' The array is passed as a parenthetical list and read back after each step,
				' because ParsePropagating takes the list by reference.
				returnExpression = DirectCast(subExpressionList, SubexpressionArray)
				If Not isParsed Then Return False
			Loop
			If Not SubexpressionArray.ParseArray(returnExpression, errorMessage) Then Return False
			' The loop ends with currentIndex on the closing atom, which is recorded for rendering
			' and then skipped.
			returnExpression.lAtomRight = mx.atoms(currentIndex)
			currentIndex += 1
			Return True
		End Function

		''' <summary>Does the work of parsing a partial basic expression from the parsed atoms.</summary>
		''' <param name="mx">Represents the owner expression of the atoms list.</param>
		''' <param name="currentIndex">Represents the index of the current atom in the atoms list.</param>
		''' <param name="currentSubexpression">Represents the current subexpression being discerned.  
		''' This value is passed by reference and updated as a series of basic expressions are parsed in series.</param>
		''' <param name="currentPrecedence">Represents the current precedence of the base subexpression.  This value is passed by reference and updated as the
		''' base expression is built.</param>
		''' <param name="insideParens">Indicates that the completion of the expression hasn't occurred yet and a right parenthesis is needed
		''' to complete the expression.</param>
		''' <param name="subExpressionList">Represents the list to which the expression should be added.</param>
		''' <param name="errorMessage">Represents an error message (upon failure).</param>
		''' <returns>The expression discerned if valid or errorMessage (ByRef) text otherwise.</returns>
		Private Shared Function ParseBasicExpression(mx As MathExpression, ByRef currentIndex As Integer,
		 ByRef currentSubexpression As SubexpressionCompound, ByRef currentPrecedence As OperatorPrecendenceEnum,
		 ByRef insideParens As Boolean, ByRef subExpressionList As SubexpressionParenthetical, ByRef errorMessage As String) As Boolean

			Dim currentAtom As Atom = mx.atoms(currentIndex) 'Get current atom.
			Dim atomNextNext As Atom ' Holds the atom following the next atom in atoms list or nothing if out of range.
			Dim nextSubexpression As SubexpressionCompound ' Holds a newly parsed subexpression or atom.
			Dim aoLast As AtomOperator ' Holds the preceding operator atom.
			Dim aoNext As AtomOperator ' Holds the following operator atom.
			Dim pNext As OperatorPrecendenceEnum 'Holds the precedence of the operator following the next atom.
			Dim pLast As OperatorPrecendenceEnum ' Holds the precedence of the operator preceding the next atom.
			Dim spx As SubexpressionParenthetical
			Dim sxa As SubexpressionArray
			Dim sxf As SubexpressionFunction
			' Add new atom to list at the current index. Single operand expression:
			If currentSubexpression Is Nothing Then
				currentSubexpression = New SubexpressionCompound(mx, New SubexpressionAtom(mx, currentAtom))
				subExpressionList.AddSubexpression(currentSubexpression)
				currentIndex += 1
				Return True
			End If
			' After the first operand, every step must start with an operator followed by its
			' operand.
			If currentAtom.AtomType <> AtomTypeEnum.Operator Then
				errorMessage = "Operator atom expected at index " & currentIndex.ToString & ", but an atom of type " &
				 currentAtom.AtomType.ToString & " occurs."
				Return False
			End If
			' An operator with nothing after it fails without setting errorMessage.
			If mx.atoms.Count <= currentIndex + 1 Then Return False
			aoLast = DirectCast(currentAtom, AtomOperator)
			currentAtom = mx.atoms(currentIndex + 1)
			nextSubexpression = Nothing
			If currentAtom.AtomType = AtomTypeEnum.LeftParen Then
				' Invoke recursively to parse a parenthetical expression:
				currentIndex += 1
				spx = Nothing
				If Not ParseParentheticalExpression(mx, currentIndex, spx, errorMessage) Then Return False
				nextSubexpression = New SubexpressionCompound(mx, spx)
			ElseIf currentAtom.AtomType = AtomTypeEnum.LeftBracket Then
				' Parse an array expression:
				currentIndex += 1
				sxa = Nothing
				If Not ParseArrayExpression(mx, currentIndex, sxa, errorMessage) Then Return False
				nextSubexpression = New SubexpressionCompound(mx, sxa)
			ElseIf currentAtom.AtomType = AtomTypeEnum.Function Then
				' Parse a function expression:
				currentIndex += 1
				sxf = Nothing
				If Not ParseFunctionalExpression(mx, currentIndex, sxf, errorMessage) Then Return False
				nextSubexpression = sxf
			Else
				' Add single atom from the group of basic atom types to the parenthetical expression:
				nextSubexpression = New SubexpressionCompound(mx, New SubexpressionAtom(mx, currentAtom))
				' A plain operand consumes two atoms, the operator and itself; the recursive
				' parsers advance currentIndex themselves.
				currentIndex += 2
			End If
			aoNext = Nothing 'Holds a reference to the atom following the next atom.
			atomNextNext = Nothing
			If currentIndex < mx.atoms.Count Then atomNextNext = mx.atoms(currentIndex) 'Hold the atom following the next
			If atomNextNext IsNot Nothing AndAlso atomNextNext.AtomType = AtomTypeEnum.Operator Then _
			 aoNext = DirectCast(atomNextNext, AtomOperator) 'Hold the atom following the next
			If aoNext Is Nothing Then
				pNext = OperatorPrecendenceEnum.None
			Else
				pNext = AtomOperator.GetPrecedence(aoNext.OperatorType)
			End If
			pLast = AtomOperator.GetPrecedence(aoLast.OperatorType)
			' Strengthen the atoms list if the preceding operator is of lower order of operations
			'  than the following operator:
			If pLast < pNext Then
				Dim j As Integer = currentIndex
				Dim spx1 = New SubexpressionParenthetical(mx, True, False)
				Dim innerPrecedence = pNext
				spx1.AddSubexpression(nextSubexpression)
				Do While pLast < innerPrecedence AndAlso j < mx.atoms.Count AndAlso Not mx.atoms.Item(j).AtomType = AtomTypeEnum.RightParen
					If Not ParsePropagating(mx, j, nextSubexpression, innerPrecedence, insideParens, spx1, errorMessage) Then Return False
				Loop
				If 0 < spx1.SubexpressionCount Then nextSubexpression = New SubexpressionCompound(mx, spx1)
				currentIndex = j
				pNext = innerPrecedence
			End If
			If Not CloseSubexpression(mx, currentSubexpression, aoLast, nextSubexpression, subExpressionList, errorMessage) _
			 Then Return False
			' The caller compares later operators against the precedence of the operator that
			' follows this operand.
			currentPrecedence = pNext
			Return True
		End Function

		''' <summary>Parses a function expression from the atoms list to be added to a subexpression list.</summary>
		''' <param name="mx">Represents the current math expression.</param>
		''' <param name="currentIndex">Represents an index in the atoms list which is incremented from its current value until it
		''' corresponds to a <see cref="AtomTypeEnum.RightParen">right parenthesis atom type</see>.</param>
		''' <param name="returnExpression">Represents the parsed function expression.</param>
		''' <param name="errorMessage">Represents any error message.</param>
		''' <returns>Indicates a valid completion when TRUE or an invalid completion with errorMessage text.</returns>
		Private Shared Function ParseFunctionalExpression(mx As MathExpression, ByRef currentIndex As Integer,
		 ByRef returnExpression As SubexpressionFunction, ByRef errorMessage As String) As Boolean

			Dim functionAtom As AtomFunction ' Holds the function atom
			Dim subexList As SubexpressionParenthetical 'Holds a parenthetical subexpression set for a creating the function base.
			Dim leftParenAtom As AtomLeftParen
			Dim currentPrecedence As OperatorPrecendenceEnum 'Holds the current precedence of the base subexpression.
			Dim isInParens As Boolean 'Holds a flag indicating that the the current atom is within parentheses.
			Dim currentSubexpression As SubexpressionCompound 'Holds value of current subexpression, the series of which are combined into function arguments separated by commas.

			If mx.atoms.Count <= currentIndex + 1 Then Return False

			' Determine that the next atom is a left parenthesis.
			functionAtom = DirectCast(mx.atoms(currentIndex), AtomFunction)
			' A function atom must be followed directly by "(".
			If mx.atoms(currentIndex + 1).AtomType <> AtomTypeEnum.LeftParen Then
				errorMessage = "Function symbol not followed by left parenthesis."
				Return False
			End If
			leftParenAtom = DirectCast(mx.atoms(currentIndex + 1), AtomLeftParen)

			' Fill in the return subexpression and set up the function base:
			subexList = New SubexpressionParenthetical(mx, False, leftParenAtom.ImpliedNegative)
			subexList.lAtomLeft = leftParenAtom
			returnExpression = New SubexpressionFunction(mx, functionAtom, subexList)
			currentPrecedence = OperatorPrecendenceEnum.None
			currentSubexpression = Nothing
			isInParens = True
			currentIndex += 2

			Do While isInParens
				If Not ParsePropagating(mx, currentIndex, currentSubexpression,
				 currentPrecedence, isInParens, subexList, errorMessage) Then Return False
			Loop
			' Set the right parenthesis to the return subexpression:
			subexList.lAtomRight = mx.atoms(currentIndex)

			' Parse the arguments within the base expression:
			If Not SubexpressionFunction.ParseArguments(returnExpression, mx.reparseOnEval, mx.localSymbols, errorMessage) Then
				Return False
			End If

			currentIndex += 1
			Return True

		End Function

		''' <summary>Parses a parenthetical expression from the atoms list to be added to a subexpression list.</summary>
		''' <param name="mx">Represents the owner expression.</param>
		''' <param name="currentIndex">Represents an index in the atoms list which is incremented from its current value until it
		''' corresponds to a <see cref="AtomTypeEnum.RightParen">right parenthesis atom type</see>.</param>
		''' <param name="returnExpression">Represents a parenthetical subexpression.</param>
		''' <param name="errorMessage">Represents a possible error message.</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Shared Function ParseParentheticalExpression(mx As MathExpression,
			 ByRef currentIndex As Integer, ByRef returnExpression As SubexpressionParenthetical,
			 ByRef errorMessage As String) As Boolean

			Dim isInParens As Boolean = True ' Flag indicating that a left paren has been discovered and a match to the right side is pending.
			Dim currentSubexpression As SubexpressionCompound 'Holds the subexpression currently being built within the parentheses.
			Dim currentPrecedence As OperatorPrecendenceEnum = OperatorPrecendenceEnum.None 'Holds the current precedence as the expression is compounded within the parentheses.
			Dim lap = DirectCast(mx.atoms.Item(currentIndex), AtomLeftParen)

			' Fill in the return parenthetical subexpression:
			returnExpression = New SubexpressionParenthetical(mx, False, lap.ImpliedNegative)
			returnExpression.lAtomLeft = lap
			currentSubexpression = Nothing
			currentPrecedence = OperatorPrecendenceEnum.None
			currentIndex += 1
			Do While isInParens
				If Not ParsePropagating(mx, currentIndex, currentSubexpression,
				 currentPrecedence, isInParens, returnExpression, errorMessage) Then Return False
			Loop
			returnExpression.lAtomRight = mx.atoms.Item(currentIndex)
			currentIndex += 1

			Return True
		End Function

		''' <summary>Does the work of parsing an expression from the parsed atoms within the atoms list.</summary>
		''' <param name="mx">Represents the owner expression of the atom list.</param>
		''' <param name="currentIndex">Represents the current index of the array list which has been processed up to this point and
		''' must be returned.</param>
		''' <param name="currentSubexpression">Represents the current subexpression being discerned.  
		''' This value is passed by reference and updated as a series of basic expressions are parsed in series.</param>
		''' <param name="currentPrecedence">Represents the current precedence of the base subexpression.  This value is passed by reference and updated as the
		''' base expression is built.</param>
		''' <param name="insideParens">Indicates that the completion of the expression hasn't occurred yet and a right parenthesis is needed
		''' to complete the expression.</param>
		''' <param name="subExpressionList">Represents the list to which the expression should be added.</param>
		''' <param name="errorMessage">Represents an error message (upon failure).</param>
		''' <returns>The expression discerned if valid or errorMessage (ByRef) text otherwise.</returns>
		Private Shared Function ParsePropagating(mx As MathExpression, ByRef currentIndex As Integer, ByRef currentSubexpression As SubexpressionCompound, ByRef currentPrecedence As OperatorPrecendenceEnum, ByRef insideParens As Boolean, ByRef subExpressionList As SubexpressionParenthetical, ByRef errorMessage As String) As Boolean
			Dim sxp As SubexpressionParenthetical
			Dim sxa As SubexpressionArray
			Dim sxf As SubexpressionFunction
			' Running out of atoms fails without a message, so an unclosed "(" or "[" fails when
			' the list ends.
			If mx.atoms.Count <= currentIndex Then Return False
			Select Case mx.atoms.Item(currentIndex).AtomType
				Case AtomTypeEnum.LeftParen
					sxp = Nothing
					If Not ParseParentheticalExpression(mx, currentIndex, sxp, errorMessage) Then Return False
					currentSubexpression = New SubexpressionCompound(mx, sxp)
					subExpressionList.AddSubexpression(currentSubexpression)
				Case AtomTypeEnum.LeftBracket
					sxa = Nothing
					If Not ParseArrayExpression(mx, currentIndex, sxa, errorMessage) Then Return False
					currentSubexpression = New SubexpressionCompound(mx, sxa)
					subExpressionList.AddSubexpression(currentSubexpression)
				' A closing atom ends the enclosing loop without advancing currentIndex, leaving
				' it on the closing atom for the caller.
				Case AtomTypeEnum.RightParen
					insideParens = False
				Case AtomTypeEnum.RightBracket
					insideParens = False
				Case AtomTypeEnum.Function
					sxf = Nothing
					If Not ParseFunctionalExpression(mx, currentIndex, sxf, errorMessage) Then Return False
					currentSubexpression = sxf
					subExpressionList.AddSubexpression(currentSubexpression)
				Case Else
					If Not ParseBasicExpression(mx, currentIndex, currentSubexpression, currentPrecedence, insideParens, subExpressionList, errorMessage) Then Return False
			End Select
			Return True
		End Function

		''' <summary>Does the work of parsing an expression from the parsed atoms list.</summary>
		''' <param name="mx">Represents the owner <see cref="MathExpression">expression</see> to be parsed.</param>
		''' <returns>Returns a boolean value which is TRUE if the partial expression was parsed successfully.</returns>
		Private Shared Function ParseSubexpressions(mx As MathExpression) As Boolean
			Dim currentIndex As Integer 'Holds the current atom index within the atoms list to facilitate expression parsing.
			Dim insideParens As Boolean
			Dim currentSubexpression As SubexpressionCompound 'Holds a partial subexpression to which an atom within the atom list is added.
			Dim currentPrecedence As OperatorPrecendenceEnum = OperatorPrecendenceEnum.None 'Holds the precedence level of the current subexpression.
			Dim lastValidIndex As Integer  'Holds the index of the last valid atom index in the atoms list.

			currentIndex = 0
			currentSubexpression = Nothing
			currentPrecedence = OperatorPrecendenceEnum.None
			lastValidIndex = -1
			Dim indexEnd As Integer ' Holds the terminus of the parse process.

			' Parse the atoms up to the request for value atom, if any:
			If 0 < mx.indexRQVAtom Then
				indexEnd = mx.indexRQVAtom
			Else
				indexEnd = mx.atoms.Count
			End If

			' Process the atoms list into the parenthetical subexpression which is then reduced further into function, statement, compound, and then atomic subexpressions.
			Do While currentIndex < indexEnd
				If Not ParsePropagating(mx, currentIndex, currentSubexpression,
				 currentPrecedence, insideParens, mx.subexpressionMain, mx.lValidationLog) Then
					SetLastValidCharIndex(mx, lastValidIndex)
					Return False
				End If
				' lastValidIndex is the last atom consumed, so on failure the valid part ends at
				' that atom's last character.
				lastValidIndex = currentIndex - 1
			Loop
			mx.subexpressionMain.Polish(Nothing)

			' Parse main RQV to separate subexpression:
			If 0 < mx.indexRQVAtom AndAlso mx.atoms.Count > mx.indexRQVAtom + 1 Then
				currentIndex = mx.indexRQVAtom + 1
				indexEnd = mx.atoms.Count
				currentSubexpression = Nothing
				currentPrecedence = OperatorPrecendenceEnum.None
				insideParens = False
				mx.subexpressionRQV = New SubexpressionParenthetical(mx, False, False)
				Do While currentIndex < indexEnd
					If Not ParsePropagating(mx, currentIndex, currentSubexpression,
					 currentPrecedence, insideParens, mx.subexpressionRQV, mx.lValidationLog) Then
						SetLastValidCharIndex(mx, lastValidIndex)
						Return False
					End If
					lastValidIndex = currentIndex - 1
				Loop
				mx.subexpressionRQV.Polish(Nothing)

				' If RQV subexpression contains only a single number, make it explicit for easier editing:
				Dim sx As SubexpressionOperand = DirectCast(mx.subexpressionRQV(0), SubexpressionOperand) ' Assume first operand
				If sx.ComponentType = SubexpressionOperand.ComponentEnum.Compound Then
					Dim sxc As SubexpressionCompound = DirectCast(sx, SubexpressionCompound)
					If sxc.BaseExpression.GetType Is GetType(SubexpressionAtom) Then
						Dim sxa = DirectCast(sxc.BaseExpression, SubexpressionAtom)
						If sxa.Atom.AtomType = AtomTypeEnum.Number Then SubexpressionParenthetical.MakeExplicit(mx.subexpressionRQV)
					End If
				ElseIf sx.GetType Is GetType(SubexpressionAtom) Then
					Dim sxa = DirectCast(sx, SubexpressionAtom)
					If sxa.Atom.AtomType = AtomTypeEnum.Number Then SubexpressionParenthetical.MakeExplicit(mx.subexpressionRQV)
				End If
			End If
			Return True
		End Function

		''' <summary>Sets <see cref="MathExpression.indexLastValidChar" /> according to the position of the last 
		''' valid atom in the atoms list.</summary>
		''' <param name="mx"><see cref="MathExpression">Expression</see> containing the valid portions of the atoms list.</param>
		''' <param name="currentAtomIndex">The index of the current atom within the atoms list.</param>
		Private Shared Sub SetLastValidCharIndex(mx As MathExpression, currentAtomIndex As Integer)
			Dim validAtom As Atom 'Holds the valid atom
			' -1 means no atom was consumed, so no character is valid.
			If currentAtomIndex < 0 Then
				mx.indexLastValidChar = -1
			Else
				validAtom = mx.atoms(currentAtomIndex)
				mx.indexLastValidChar = validAtom.charRng.EndIndex
			End If
		End Sub

		''' <summary>Gets the list of character ranges to be spell checked in the display control.</summary>
		Public ReadOnly Property SpellCheckCharRanges() As CharacterRange() Implements IMathExpression.SpellCheckCharRanges
			Get
				Return Me.lSpellCheckCharRanges
			End Get
		End Property

		''' <summary>Finds the editing atom in the atoms list and retrieves a suggestion list
		''' based on the atom in context.</summary>
		''' <param name="mx">The current expression on display in the expression editor textbox.</param>
		''' <param name="editingCharIndex">Holds the index within the current input string of the caret position under edit by the user.</param>
		''' <returns></returns>
		Private Shared Function FindEditingAtom(mx As MathExpression, editingCharIndex As Integer
			) As Boolean
			Dim editingFuncInfo As FuncInfo 'Holds info about the editing function info.
			Dim colPreviousSubstring As Integer 'Holds the position of the period within a compound symbol.
			Dim fm As FunctionMetadata 'Holds the preferred function metadata.
			Dim i As Integer 'Holds the index of the current word or character range.
			Dim wr As AtomWordCharRange

			With mx
				Do While i < .atomWordCharRanges.Count
					wr = .atomWordCharRanges(i)
					' The caret matches a word when it is after the word's first character and no
					' further than just past its last. For a word at 4 with length 3, caret
					' positions 5 to 7 match and 4 does not.
					If wr.wordStart < editingCharIndex AndAlso editingCharIndex <= wr.wordStart + wr.wordLength Then
						' store this char range as the editing char range
						.editingCharRange = wr

						Dim rangeAtomType As AtomTypeEnum = AtomTypeEnum.None
						Dim rangeCharType = Atom.GetAtomType(.lInputString(wr.wordStart))
						If wr.atom IsNot Nothing Then rangeAtomType = wr.atom.AtomType
						' Adjust for possible compound symbol item
						If rangeAtomType = AtomTypeEnum.Symbol AndAlso wr.atom.Symbol.Contains(".") Then
							' Compound symbol
							.replaceEditingWord = True
							colPreviousSubstring = wr.atom.Symbol.IndexOf(".")
							' If the cursor is past the period:
							If editingCharIndex - wr.wordStart > colPreviousSubstring Then
								.editingWordLength = wr.wordLength - colPreviousSubstring - 1
								.editingWordStart = wr.wordStart + colPreviousSubstring + 1
							Else
								.editingWordLength = colPreviousSubstring
								.editingWordStart = wr.wordStart
							End If
							.editingWordSelectionLength = Math.Max(0, editingCharIndex - .editingWordStart)
						Else
							' Normal item
							.editingWordStart = wr.wordStart
							.editingWordLength = wr.wordLength
							.editingWordSelectionLength = editingCharIndex - wr.wordStart
							' Names, text, and operators written with non-operator characters are
							' replaced as a whole when a suggestion is taken; other words have the
							' suggestion inserted.
							If rangeAtomType = AtomTypeEnum.Symbol OrElse rangeAtomType = AtomTypeEnum.Function OrElse
						   rangeAtomType = AtomTypeEnum.Units OrElse rangeAtomType = AtomTypeEnum.Text OrElse
						   rangeAtomType = AtomTypeEnum.Operator AndAlso rangeCharType <> AtomTypeEnum.Operator _
							 Then
								.replaceEditingWord = True
							Else
								.replaceEditingWord = False
							End If
						End If
						.editingWordSelection = .lInputString.Substring(.editingWordStart, .editingWordSelectionLength)
						' A leading minus is not part of the word offered for completion.
						If rangeAtomType = AtomTypeEnum.Symbol AndAlso .editingWordSelection.StartsWith("-") Then
							.editingWordSelection = .editingWordSelection.Substring(1)
							.editingWordStart += 1
							.editingWordLength -= 1
							.editingWordSelectionLength -= 1
						End If

						' Override editing function info if function overload is specified:
						editingFuncInfo = wr.funcInfo
						If .functionPreferred IsNot Nothing AndAlso editingFuncInfo IsNot Nothing AndAlso
					 FunctionManager.FunctionCollection.ContainsKey(editingFuncInfo.FunctionName) Then
							fm = .functionPreferred
							Dim editingArgIndex As Integer = wr.argIndex ' Holds the editing argument index.
							' When the caret is past the preferred overload's arguments, a
							' parameter array reuses its last argument type. Otherwise overloads
							' for editingArgIndex + 1 arguments are looked up, and the first one
							' becomes preferred.
							If editingArgIndex >= fm.ArgCount Then
								If fm.HasParamArray Then
									editingArgIndex = fm.ArgCount - 1
								Else
									Dim fms As New List(Of FunctionMetadata)
									FunctionManager.FunctionCollection.GetOverloads(editingFuncInfo.FunctionName,
								  editingArgIndex + 1, fms)
									If fms.Count > 0 Then
										.functionPreferred = fms(0)
										fm = .functionPreferred
									End If
								End If
							End If
							If 0 <= editingArgIndex AndAlso editingArgIndex < fm.ArgCount Then
								.functionArgSpecialType = fm.ArgSpecialTypes(editingArgIndex)
								Select Case .functionArgSpecialType
									Case FunctionArgSpecialTypeEnum.None, FunctionArgSpecialTypeEnum.TablesOnly,
									 FunctionArgSpecialTypeEnum.TableColumnsIncluded, FunctionArgSpecialTypeEnum.TableColumnsOnly
										' Table symbols named earlier in the expression supply
										' column suggestions, and an argument with no special type
										' is upgraded to TableColumnsIncluded when one is found.
										If .ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.None Then
											Dim xs = .lExpressionSystem
											For j = i - 1 To 0 Step -1
												Dim range = .atomWordCharRanges(j)
												If range.atom IsNot Nothing AndAlso range.atom.AtomType = AtomTypeEnum.Symbol AndAlso xs.HasSymbol(range.atom.Symbol) Then
													Dim sd As SymbolDefinition = xs.GetSymbolDefinition(range.atom.Symbol)
													If sd.AssignmentType = SymbolAssignmentTypeEnum.Table Then
														If .functionArgSpecialType = FunctionArgSpecialTypeEnum.None Then .functionArgSpecialType = FunctionArgSpecialTypeEnum.TableColumnsIncluded
														.functionArgTables.Add(DirectCast(sd.AssigningExpression, Table))
													End If
												End If
											Next
										End If
									Case FunctionArgSpecialTypeEnum.KeyWords
										.functionArgKeyWords = fm.ArgKeyWords(editingArgIndex)
									Case FunctionArgSpecialTypeEnum.ObjectProperty
										' Object property symbols: obj_sym "." propertyName e.g. ("ObjectSymbol.Property").
										RequestObjectPropertySuggestions(mx, fm, i)
									Case FunctionArgSpecialTypeEnum.ContextualKeyWords
										.RequestContextualKeyWords(fm, i)
									Case Else
								End Select
							End If
						End If
						' The first matching word range wins.
						Return True
					End If
					i += 1
				Loop
			End With
			Return False

		End Function

		''' <summary>Retrieves a list of suggestions to be displayed while the user is editing the expression.</summary>
		''' <param name="mx">Represents the base object as a math expression.</param>
		''' <param name="suggestionList"></param>
		Private Shared Sub GetOperandSuggestions(mx As MathExpression, ByRef suggestionList As List(Of EditingSuggestion))

			Dim acr = mx.editingCharRange
			Dim art As AtomTypeEnum = AtomTypeEnum.None
			If acr.atom IsNot Nothing Then art = acr.atom.AtomType
			Dim oper As Boolean = (art = AtomTypeEnum.Symbol OrElse art = AtomTypeEnum.Function OrElse
				art = AtomTypeEnum.Units)
			' The units list is built once from all compound types except None and Other, and is
			' shared by all expressions; the degree unit is offered as "deg".
			If unitsSuggestionList Is Nothing Then
				unitsSuggestionList = New List(Of String)
				For Each ct In DirectCast(System.Enum.GetValues(GetType(Units.CompoundTypeEnum)), Units.CompoundTypeEnum())
					If Not ct = Units.CompoundTypeEnum.None AndAlso Not ct = Units.CompoundTypeEnum.Other Then
						For Each u In Units.GetUnitsList(ct)
							If u Is Units.DegreeUnits Then
								unitsSuggestionList.Add("deg")
							Else
								unitsSuggestionList.Add(u.ToString())
							End If
						Next
					End If
				Next
			End If

			Dim imgEditingWordSelection As Image = Nothing  'Holds the icon associated with editing suggestions of a particular type
			Dim suggestionTypes() As SuggestionTypeEnum = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol, SuggestionTypeEnum.Units} 'Holds the list of suggestion types to be applied based on the atom, operator, etc.
			' symsAdded starts True only when the caret is on a symbol, function or units name. In
			' that case the pattern filters the suggestions and every collected item is offered.
			Dim symsAdded = oper
			Dim sbInputString As String

			Dim lst As New List(Of String)
			Dim rgx As Regex = Nothing
			If art = AtomTypeEnum.Symbol AndAlso acr.atom.Symbol.Contains(".") Then
				suggestionTypes = {SuggestionTypeEnum.Property, SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
			Else
				Select Case mx.functionArgSpecialType
					Case FunctionArgSpecialTypeEnum.KeyWords
						symsAdded = True
						suggestionTypes = {SuggestionTypeEnum.KeyWords, SuggestionTypeEnum.Symbol}
					Case FunctionArgSpecialTypeEnum.ContextualKeyWords
						If mx.functionArgKeyWords Is Nothing Then
							suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						Else
							symsAdded = True
							suggestionTypes = {SuggestionTypeEnum.KeyWords, SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						End If
					Case FunctionArgSpecialTypeEnum.ObjectReference
						suggestionTypes = {SuggestionTypeEnum.Symbol}
					Case FunctionArgSpecialTypeEnum.ObjectProperty
						If mx.functionArgKeyWords Is Nothing Then
							suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						Else
							symsAdded = True
							suggestionTypes = {SuggestionTypeEnum.KeyWords, SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						End If
					Case FunctionArgSpecialTypeEnum.TablesOnly, FunctionArgSpecialTypeEnum.TableColumnsOnly
						suggestionTypes = {SuggestionTypeEnum.Symbol}
					Case FunctionArgSpecialTypeEnum.TableColumnsIncluded
						If mx.editingWordSelectionLength = 0 OrElse art = AtomTypeEnum.Operator Then
							suggestionTypes = {SuggestionTypeEnum.Symbol}
						ElseIf acr.atom IsNot Nothing AndAlso art = AtomTypeEnum.Number Then
							suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol, SuggestionTypeEnum.Units}
						Else
							suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						End If

					Case Else
						Select Case art
							Case AtomTypeEnum.Number
								suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol, SuggestionTypeEnum.Units}
							Case AtomTypeEnum.Symbol, AtomTypeEnum.Units
								suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol, SuggestionTypeEnum.Units}
							Case Else
								suggestionTypes = {SuggestionTypeEnum.Function, SuggestionTypeEnum.Symbol}
						End Select
				End Select
			End If

			sbInputString = mx.editingWordSelection
			rgx = Nothing
			' Without a pattern, every name of each type is collected.
			If symsAdded Then rgx = MathExpression.GetSuggestionRgx(mx)
			For Each st In suggestionTypes
				Select Case st
					Case SuggestionTypeEnum.Function
						' If the user edits a table column header or cell, table expression functions are included.
						Dim itemContext = ApplicableContextEnum.All
						If GetType(Table.tblMathExpression).IsAssignableFrom(mx.GetType) Then
							Dim tx = DirectCast(mx, Table.tblMathExpression)
							If tx.TableItem.ItemType = Table.ItemTypeEnum.ColumnHeader OrElse
							 tx.TableItem.ItemType = Table.ItemTypeEnum.Cell Then
								itemContext = itemContext Or ApplicableContextEnum.TableExpression
							End If
						End If
						FunctionManager.FunctionCollection.RequestFunctionNames(rgx, itemContext, lst)
						If mx.lExpressionSystem IsNot Nothing Then mx.lExpressionSystem.RequestSymbolFunctionNames(rgx, lst)
						imgEditingWordSelection = My.Resources.Icon16_Function
					Case SuggestionTypeEnum.KeyWords
						lst.AddRange(mx.functionArgKeyWords)
						imgEditingWordSelection = My.Resources.Icon16_Symbol
					Case SuggestionTypeEnum.Symbol
						If mx.lExpressionSystem Is Nothing Then
						Else
							mx.lExpressionSystem.RequestSymbolNames(mx.functionArgSpecialType, rgx, mx.functionArgTables, lst)
						End If
						imgEditingWordSelection = My.Resources.Icon16_Symbol
						' Add local function arguments:
						For Each sym In mx.functionArgSymbols
							lst.Add(sym)
						Next
					Case SuggestionTypeEnum.Units
						For Each u In unitsSuggestionList
							If rgx Is Nothing OrElse rgx.IsMatch(u) Then
								Dim suggestionAdded = False
								For Each es In suggestionList
									If es.Text = u Then
										suggestionAdded = True
										Exit For
									End If
								Next
								If Not suggestionAdded Then lst.Add(u)
							End If
						Next
						imgEditingWordSelection = My.Resources.Icon16_Units
					Case SuggestionTypeEnum.Property
						' The part before the first period names the object reference whose
						' properties are offered; any other kind of symbol offers nothing.
						Dim key = DirectCast(mx.editingCharRange.atom, AtomSymbol) 'Holds the symbol in context
						Dim offset = key.Symbol.IndexOf(".")
						Dim sdOBj = key.Symbol.Substring(0, offset)
						If mx.lExpressionSystem Is Nothing Then Continue For
						If Not mx.lExpressionSystem.HasSymbol(sdOBj) Then Continue For
						Dim sd = mx.lExpressionSystem.GetSymbolDefinition(sdOBj)
						If sd.AssignmentType <> SymbolAssignmentTypeEnum.ObjectReference Then Continue For
						Dim ox = DirectCast(sd.AssigningExpression, ObjRefExpression)
						If ox.Object Is Nothing Then Continue For
						If Not ObjRefExpression.RequestPropertyNames(ox.Object, rgx, lst) Then
							' If the property names cannot be read, the partial list is discarded.
							lst.Clear()
							Continue For
						End If
						imgEditingWordSelection = My.Resources.Icon16_Properties
				End Select
				' Duplicates are removed within each suggestion type, and lst is emptied before
				' the next type.
				lst.ClearDuplicates()
				' When the caret is not on a name and the argument has no special type, nothing is
				' offered.
				If symsAdded Then
					' Add all suggestions if word (atom) is a symbol, function name, units, or an operator type that
					'  allows comma:
					For Each s In lst
						suggestionList.Add(New EditingSuggestion(st, sbInputString, s, imgEditingWordSelection))
					Next
				ElseIf mx.functionArgSpecialType = FunctionArgSpecialTypeEnum.KeyWords Then
					If st = SuggestionTypeEnum.KeyWords AndAlso Not symsAdded Then
						For Each s In lst
							suggestionList.Add(New EditingSuggestion(st, sbInputString, s, imgEditingWordSelection))
						Next
					End If
				ElseIf Not mx.functionArgSpecialType = FunctionArgSpecialTypeEnum.None Then
					For Each s In lst
						suggestionList.Add(New EditingSuggestion(st, sbInputString, s, imgEditingWordSelection))
					Next
				End If
				lst.Clear()
			Next

			' The combined list is sorted once, at the end.
			suggestionList.Sort()
		End Sub

		''' <summary>Gets a regular expression object for use with suggestions during
		''' edit.</summary>
		''' <param name="mx">Represents the current expression.</param>
		''' <returns>Returns a regular expression object based on the current editing word selection.</returns>
		Protected Shared Function GetSuggestionRgx(mx As MathExpression) As Regex
			' A single character matches names that start with it; longer text matches anywhere in
			' the name, ignoring case. "a" matches "abs" but not "tan", while "an" matches "tan".
			' Quotes are trimmed and the text escaped, so operator characters match literally.
			If mx.editingWordSelection.Length > 1 Then
				Return New Regex("^.*" & Regex.Escape(mx.editingWordSelection.Trim(""""c)) & ".*", RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)
			Else
				Return New Regex("^" & Regex.Escape(mx.editingWordSelection.Trim(""""c)) & ".*", RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)
			End If
		End Function

		''' <summary>Requests editing suggestions based upon the word or character range at the current position
		''' of the cursor.</summary>
		''' <param name="editingCharIndex">Represents the exact character position in the input string in the
		''' rendered expression by the input string editor.</param>
		''' <param name="functionPreferred">Represents the preferred function metadata, if different from the default one.</param>
		''' <returns>Returns a <see cref="SuggestionsFoundArgs">suggestions found object</see> containing
		''' suggestions after user editing of the math expression.</returns>
		Friend Function RequestEditingSuggestions(editingCharIndex As Integer, functionPreferred As FunctionMetadata) As SuggestionsFoundArgs
			' Previous editing state is cleared first, so positions and argument lists from an
			' earlier request do not carry into this one.
			Me.ClearSuggestions()

			Me.editingCharIndex = editingCharIndex
			Me.functionPreferred = functionPreferred

			Dim editingSuggestions As New List(Of EditingSuggestion)
			If Me.editingCharIndex >= 0 AndAlso FindEditingAtom(Me, Me.editingCharIndex) Then
				' Obtain all suggestions essentially based on char range but also on editing atom.
				If Me.editingWordLength > 0 OrElse Me.editingCharRange.atom.Symbol.Contains(".") OrElse
				 Me.functionArgSpecialType <> FunctionArgSpecialTypeEnum.None Then
					GetOperandSuggestions(Me, editingSuggestions)
				End If
			End If
			With Me.editingCharRange
				' The function name, argument index and argument count are reported only when the
				' caret is inside a function's arguments; otherwise they are empty and -1.
				If Me.editingCharRange Is Nothing OrElse .funcInfo Is Nothing Then
					Return New SuggestionsFoundArgs(Me.editingWordStart, Me.editingWordLength, Me.editingWordSelectionLength, Me.replaceEditingWord, editingSuggestions.ToArray,
					 "", -1, -1, Nothing)
				Else
					Return New SuggestionsFoundArgs(Me.editingWordStart, Me.editingWordLength, Me.editingWordSelectionLength,
					 Me.replaceEditingWord, editingSuggestions.ToArray, .funcInfo.FunctionName, .argIndex, .funcInfo.argCount, Me.functionPreferred)
				End If
			End With
		End Function

		''' <summary>This method is overridden as necessary to find context specific key words.</summary>
		''' <param name="fm">Represents the function metadata in context.</param>
		''' <param name="currentAtomRangeIndex">Represents the index of the current word or character range.</param>
		Protected Overridable Sub RequestContextualKeyWords(fm As FunctionMetadata, currentAtomRangeIndex As Integer)
		End Sub

		''' <summary>Scans the preceding arguments of an object property function for an object reference symbol
		''' and provides its property names as key words.</summary>
		''' <param name="mx">Represents the current expression.</param>
		''' <param name="fm">Represents the function metadata in context.</param>
		''' <param name="currentAtomRangeIndex">Represents the index of the current word or character range.</param>
		Protected Shared Sub RequestObjectPropertySuggestions(mx As MathExpression, fm As FunctionMetadata, currentAtomRangeIndex As Integer)
			Dim editingRange As AtomWordCharRange = mx.atomWordCharRanges(currentAtomRangeIndex)
			Dim editingFuncInfo As FuncInfo = editingRange.funcInfo
			Dim ix As IExpressionSystem = mx.lExpressionSystem
			' The scan starts two ranges back, skipping the range just before the caret, and looks
			' only within the same function call. The nearest object reference symbol supplies the
			' property names.
			For j = currentAtomRangeIndex - 2 To 0 Step -1
				Dim range = mx.atomWordCharRanges(j)
				If range.funcInfo Is editingFuncInfo AndAlso range.atom IsNot Nothing AndAlso range.atom.AtomType = AtomTypeEnum.Symbol AndAlso ix.HasSymbol(range.atom.Symbol) Then
					Dim sd = ix.GetSymbolDefinition(range.atom.Symbol)
					If sd.AssignmentType = SymbolAssignmentTypeEnum.ObjectReference Then
						Dim editingAtomType As AtomTypeEnum = AtomTypeEnum.None
						If editingRange.atom IsNot Nothing Then editingAtomType = editingRange.atom.AtomType
						Dim oper As Boolean = (editingAtomType = AtomTypeEnum.Symbol OrElse editingAtomType = AtomTypeEnum.Function OrElse
						 editingAtomType = AtomTypeEnum.Units)

						Dim rgx As Regex = Nothing
						' Property names are filtered by the typed text only when the caret is on
						' a name.
						If oper Then rgx = MathExpression.GetSuggestionRgx(mx)
						Dim lst As New List(Of String)
						Dim ox = DirectCast(sd.AssigningExpression, ObjRefExpression)
						If ox.Object Is Nothing Then Exit For
						If ObjRefExpression.RequestPropertyNames(ox.Object, rgx, lst) Then
							mx.functionArgKeyWords = lst.ToArray
						End If
						Exit For
					End If
				End If
			Next
		End Sub

		''' <summary>Holds information about a function encountered while parsing the input string.</summary>
		Protected Class FuncInfo

			''' <summary>Represents the number of indexed arguments of the function type.</summary>
			Friend argCount As Integer

			''' <summary>Represents the function name.</summary>
			Private lFunctionName As String
			Public ReadOnly Property FunctionName() As String
				Get
					Return Me.lFunctionName
				End Get
			End Property

			''' <summary>Represents the number of left brackets contained within the function.</summary>
			Friend leftBrackets As Integer

			''' <summary>Create a new instance of this type.</summary>
			''' <param name="name">Represents the name of the function.</param>
			Public Sub New(name As String)
				Me.lFunctionName = name
			End Sub
		End Class

	End Class

End Namespace
