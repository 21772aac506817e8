Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace MathExpressions

  Partial Public Class Table
    Implements IAssigningExpression
    Implements IDependentOnSymbol
    Implements IExpression
    Implements IExpressionSystem
    Implements Table.ITableItem

    ' Raised to notify changes that affect rendering, but not the validity of the parsedData

    ''' <summary>
    ''' Mirrors the global definition of a symbol into the table's local definition of the same
    ''' name. The symbol must already be in symbolsLocal, or the lookup throws KeyNotFoundException.
    ''' </summary>
    Private Sub ResetHostedExpression(sdGlobal As SymbolDefinition)

      Dim sdLocal As tblSymbolDefinition
      Dim hostedExpression As tblMathExpression
      Dim expressionString As String
      Dim valueWasEvaluated As Boolean

      sdLocal = Me.symbolsLocal(sdGlobal.Symbol)
      ' When a column overrides the local symbol, no hosted expression is built or updated. The
      ' global log is cleared because validation then depends only on the local definition.
      If Me.symbolsHostedAssignmentOverridden.ContainsKey(sdLocal) Then
        sdLocal.GlobalValidationLog = "" 'Validation depends on the local symbol definition
        Exit Sub
      End If

      If sdGlobal.AssignmentType = SymbolAssignmentTypeEnum.None Then
        ' Copy possible validation errors in the global definition (symbol not defined, recursive assignments, etc.)
        sdLocal.GlobalValidationLog = sdGlobal.ValidationLog
      Else
        sdLocal.GlobalValidationLog = ""
      End If

      Select Case sdGlobal.AssignmentType
        Case SymbolAssignmentTypeEnum.MathExpression, SymbolAssignmentTypeEnum.FunctionalExpression
          expressionString = CType(sdGlobal.AssigningExpression, IExpression).InputString
          If Me.symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            hostedExpression = CType(Me.symbolsHostedAssigningExpressions(sdLocal), tblMathExpression)
            ' The same text that is already evaluated only needs its evaluation invalidated. Any
            ' other case assigns the new text to the hosted expression.
            If hostedExpression.IsEvaluated AndAlso hostedExpression.InputString = expressionString Then
              MathExpression.InvalidateEvaluation(hostedExpression)
            Else
              hostedExpression.InputString = expressionString
            End If
          Else
            ' A hosted expression is created at most once per local symbol. The parse handler is
            ' attached only here, so later resets never attach it twice.
            hostedExpression = New tblMathExpression(Me, sdLocal, sdGlobal)
            MathExpression.SetExpressionSystem(hostedExpression, Me, ExpressionSystemMemberTypeEnum.Persistent)
            hostedExpression.InputString = expressionString
            SymbolDefinition.AddAssigningExpression(sdLocal, hostedExpression)
            Me.symbolsHostedAssigningExpressions.Add(sdLocal, hostedExpression)
            ' Keep global and local expression updated
            AddHandler sdGlobal.AssigningMathExpressionParsed, AddressOf GlobalSymbol_AssigningMathExpressionParsed
            Me.symbolsWatchingParsingExpressions.Add(sdGlobal, False)
          End If

        Case SymbolAssignmentTypeEnum.Table
          ' This case is unlikely to happen.  Why a Table? folder is not allowed while editing a table.
          Dim tbl As Table
          ' The local symbol hosts the same Table instance as the global one, not a copy, and is
          ' registered only once.
          If Not Me.symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            tbl = CType(sdGlobal.AssigningExpression, Table)
            SymbolDefinition.AddAssigningExpression(sdLocal, tbl)
            Me.symbolsHostedAssigningExpressions.Add(sdLocal, tbl)
          End If

        Case SymbolAssignmentTypeEnum.None
          ' Do nothing.

        Case SymbolAssignmentTypeEnum.NotEvaluable
          ' Do nothing.

        Case SymbolAssignmentTypeEnum.ObjectReference
          Dim objRef As ObjRefExpression
          ' The existing wrapper is reused. Its object is replaced in place, so the local
          ' evaluation must be invalidated explicitly.
          If Me.symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            objRef = CType(Me.symbolsHostedAssigningExpressions(sdLocal), ObjRefExpression)
            objRef.Object = CType(sdGlobal.AssigningExpression, ObjRefExpression).Object
            tblSymbolDefinition.InvalidateEvaluation(sdLocal)
          Else
            objRef = New ObjRefExpression
            objRef.Object = CType(sdGlobal.AssigningExpression, ObjRefExpression).Object
            Me.symbolsHostedAssigningExpressions.Add(sdLocal, objRef)
            SymbolDefinition.AddAssigningExpression(sdLocal, objRef)
          End If

        Case Else
          ' It must be an array
          Dim constantExpresion As ConstantExpression
          If Not sdGlobal.IsEvaluated Then
            ' Symbol-change notifications raised by this evaluation are ignored. The saved flag
            ' keeps an outer caller's True in place instead of resetting it to False on the way
            ' out.
            valueWasEvaluated = Me.ignoreSymbolChanged
            If Not valueWasEvaluated Then Me.ignoreSymbolChanged = True
            sdGlobal.Evaluate() ' Symbol.Evaluate Is False only when it was unable to evaluate it because an infinity loop.
            If Not valueWasEvaluated Then Me.ignoreSymbolChanged = False
          End If
          If Me.symbolsHostedAssigningExpressions.ContainsKey(sdLocal) Then
            Dim valueExpression As IAssigningExpression = Me.symbolsHostedAssigningExpressions(sdLocal)
            ' If the hosted expression is still a constant, only its value is refreshed. Otherwise
            ' the symbol changed kind, so the old expression is dropped and the local symbol is
            ' rebuilt from scratch.
            If GetType(ConstantExpression).IsAssignableFrom(valueExpression.GetType) Then
              constantExpresion = CType(valueExpression, ConstantExpression)
              GeneralValue.Assign(sdGlobal.Value, constantExpresion.Value)
            Else
              Me.RemoveHostedExpression(sdLocal, sdGlobal)
              Me.ResetGlobalSymbol(sdLocal)
            End If
          Else
            ' The constant is built from the global value as evaluated above.
            constantExpresion = New ConstantExpression(sdGlobal.Value)
            SymbolDefinition.AddAssigningExpression(sdLocal, constantExpresion)
            Me.symbolsHostedAssigningExpressions.Add(sdLocal, constantExpresion)
          End If

      End Select

    End Sub

    ''' <summary>
    ''' Each column with an outdated cell in this row is pointed at this row's index. Columns
    ''' without outdated cells keep their previous index.
    ''' </summary>
    Private Shared Sub SetEvaluatingRow(tbl As Table, rw As Row)
      Dim ixCell As Integer

      While ixCell < rw.outdatedCells.Count
        rw.outdatedCells(ixCell).Column.EvaluatingRowIndex = rw.Index
        ixCell += 1
      End While
    End Sub

    ''' <summary>
    ''' Any state change invalidates the layout. The system is notified only when the table is
    ''' attached, not evaluating, not open, and not fully evaluated.
    ''' </summary>
    Private Sub SetEvaluationState(newState As RowEvaluationStateEnum)

      Dim oldState As RowEvaluationStateEnum

      Me.isLayoutUpdated = False
      oldState = Me.lEvaluationState
      Me.lEvaluationState = newState

      If Not Me.lIsEvaluating AndAlso Not Me.lIsOpen AndAlso Not Me.lExpressionSystem Is Nothing Then
        If Not Me.lEvaluationState = RowEvaluationStateEnum.AllEvaluated Then
          Me.lExpressionSystem.NotifyEvaluationOutdated(Me)
        End If
      End If

    End Sub

    Public Sub SetExpressionSystem(xs As ExpressionSystem, ByVal memberType As ExpressionSystemMemberTypeEnum)
      Dim ixs As IExpressionSystem = xs
      SetExpressionSystem(ixs, memberType)
    End Sub

    ''' <summary>
    ''' The table must be open, or this throws. Passing the current system with the current member
    ''' type is a no-op.
    ''' </summary>
    Friend Sub SetExpressionSystem(xs As IExpressionSystem, ByVal memberType As ExpressionSystemMemberTypeEnum)
      If Not lIsOpen Then Throw New Exception("Not open; call open method first.")
      If ((xs Is Me.lExpressionSystem) AndAlso (memberType = Me.lExpressionSystemMemberType)) Then Exit Sub

      Dim oldExpressionSystem As IExpressionSystem
      Dim oldMemberType As ExpressionSystemMemberTypeEnum
      Dim expressionSystemChanged As Boolean
      oldExpressionSystem = Me.lExpressionSystem
      oldMemberType = Me.lExpressionSystemMemberType
      expressionSystemChanged = Not (xs Is Me.lExpressionSystem)

      ' The table leaves the old system before switching, and only if it was a persistent member
      ' there.
      If Me.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then Me.lExpressionSystem.Remove(Me)
      Me.lExpressionSystem = CType(xs, ExpressionSystem)
      Me.lExpressionSystemMemberType = memberType
      ' Parsed data is cleared because symbol resolution depends on the expression system.
      If Me.lIsTableNameValid Then Me.ClearParsedData()

      If Me.lExpressionSystem Is Nothing Then
        ' Detaching always forces the member type to None.
        Me.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None
      Else
        If Me.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
          Me.lExpressionSystem.AddExpression(Me)

          ' The new symbols will bring a new expressionSystem for the symbols defined as the expression
          ' Current table symbol definitions are available in _symbolsLocal collection
          ' Copy the collection in an array to avoid an error if any symbol is added or destroyed before the loop is finished
          Dim tblSymbolDefinitions(Me.symbolsLocal.Count - 1) As tblSymbolDefinition
          ' With no local symbols the array is declared as (-1), so it is empty and the loop below
          ' is skipped.
          Me.symbolsLocal.Values.CopyTo(tblSymbolDefinitions, 0)
          For Each sdLocal As tblSymbolDefinition In tblSymbolDefinitions
            Me.ResetGlobalSymbol(sdLocal)
          Next
          Dim cl As Column
          Dim cel As Table.Cell

          ' Columns whose content refers to symbols are reparsed against the new system.
          ' Cell-defined columns that override the global symbol have no dependencies to refresh.
          For Each cl In Me.lColumns

            Select Case cl.Descriptor

              Case Table.Column.DescriptorEnum.Expression, Table.Column.DescriptorEnum.SymbolExpressionDefined, Table.Column.DescriptorEnum.SymbolGlobalDefined
                Table.Column.Parse(cl)

              Case Table.Column.DescriptorEnum.SymbolCellDefined
                ' The symbol bound to the cell may have changed
                If cl.OverrideGlobalSymbol Then
                  ' Cell symbols do not have dependencies
                Else
                  Table.Column.Parse(cl)
                End If

              Case Table.Column.DescriptorEnum.None, Table.Column.DescriptorEnum.Text
            End Select

            ' Columns with no descriptor, and cell-defined columns, can hold per-cell expressions,
            ' which are reparsed one by one.
            If cl.Descriptor = Table.Column.DescriptorEnum.None OrElse cl.Descriptor = Table.Column.DescriptorEnum.SymbolCellDefined Then
              For Each cel In cl.Cells
                If cel.Descriptor = Cell.DescriptorEnum.Expression Then
                  cel.Reparse()
                End If
              Next
            End If

          Next

        End If

        ' Parsing runs for any attached system, including non-persistent member types.
        Me.Parse()
      End If

      ' Update expressions evaluated with older members
      If Not oldExpressionSystem Is Nothing AndAlso oldMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
        ' The old system is re-evaluated so that expressions that depended on this table see its
        ' removal. This happens only when the old membership was persistent and that system
        ' auto-evaluates.
        If oldExpressionSystem.AutoEvaluate Then
          ' Propagate the evaluation to the possibly existing previous dependent expressions
          oldExpressionSystem.Evaluate()
        End If
      End If

    End Sub

    ''' <summary>
    ''' The handle is formatted with the current culture's group separator, e.g. 1234567 gives
    ''' "tbl(1,234,567) name".
    ''' </summary>
    Public Overrides Function ToString() As String
      If Me.IsStatic Then
        Return "tblStatic(" & Me.lHandle.ToString("#,##0") & ") " & Me.lInputStringTableName
      Else
        Return "tbl(" & Me.lHandle.ToString("#,##0") & ") " & Me.lInputStringTableName
      End If
    End Function

    ' When False, it is not possible to display a floating header when the table bottom border is beyond the view bottom border (the table covers the window)
    Public ReadOnly Property HasFloatingHeader As Boolean
      Get
        Return Me.lHasFloatingHeader
      End Get
    End Property

    Public ReadOnly Property HeaderAscent As Single
      Get
        Return Me.lHeaderAscent
      End Get
    End Property

    Public ReadOnly Property HeaderBounds As RectangleF
      Get
        Return Me.lHeaderBounds
      End Get
    End Property

    Public ReadOnly Property HeaderBoundsFloating As RectangleF
      Get
        Return Me.lHeaderBoundsFloating
      End Get
    End Property

    Private ReadOnly Property HeaderDescent As Object
      Get
        ' For example, a header height of 30 and an ascent of 22 give a descent of 8.
        Return Me.lHeaderBounds.Height - Me.lHeaderAscent
      End Get
    End Property

    Public ReadOnly Property HeaderSeparatorBounds As RectangleF
      Get
        Return Me.lHeaderSeparatorBounds
      End Get
    End Property

    Public ReadOnly Property HeaderSeparatorBoundsFloating As RectangleF
      Get
        Return Me.lHeaderSeparatorBoundsFloating
      End Get
    End Property

    Public Property Height As Single
      Get
        Return Me.lSize.Height
      End Get
      Friend Set(value As Single)
        Me.lSize.Height = value
      End Set
    End Property

    Public ReadOnly Property InputStringAscent As Single
      Get
        Return Me.lInputStringAscent
      End Get
    End Property

    Public ReadOnly Property Bounds As RectangleF Implements ITableItem.Bounds
      Get
        Return Me.lInputStringBounds
      End Get
    End Property

    ' It is assumed that the table is rendering, in a way or another, the InputString.  RenderMode method is responsible for any change in the
    ' InputString after the table definition (folder and symbol format), which is obtained from the tableSpcificiation atom.
    Public ReadOnly Property InputStringDescent As Integer
      Get
        ' CInt rounds halves to even. For example, a height of 20.5 with an ascent of 15 gives
        ' 5.5, which becomes 6.
        Return CInt(Me.lInputStringBounds.Height - Me.lInputStringAscent)
      End Get
    End Property

    Public Property IsUserEditing As Boolean Implements IExpression.IsUserEditing
      ' Identifies the rendering of the table while the input string is being edited. Enabled in partial renderig implemented just to show the input string
      Get
        Return Me.lIsUserEditing
      End Get
      Set(value As Boolean)
        ' The event is raised on every assignment, even when the value is unchanged.
        Me.lIsUserEditing = value
        Me.isLayoutUpdated = False
        RaiseEvent RenderModeChanged(Me, New System.EventArgs)
      End Set
    End Property

    ''' <summary>
    ''' Defines the number format used when rendering the result of the evaluation.
    ''' </summary>
    ''' <remarks>Use the method similar to format function in Excel.  Read the technet for further details.</remarks>
    Public Property NumberFormat As String
      Get
        Return Me.lNumberFormat
      End Get
      Set(value As String)
        ' Assigning an equal value returns early and raises no event.
        If Me.lNumberFormat = value Then Exit Property
        Dim lOpenedByCaller As Boolean = Me.lIsOpen
        ' The table is opened only if the caller had not opened it, and it is closed again only in
        ' that case.
        If Not lOpenedByCaller Then Me.Open()
        Me.lNumberFormat = value
        Me.InvalidateLayout()
        RaiseEvent RenderModeChanged(Me, New System.EventArgs)
        If Not lOpenedByCaller Then Me.Close()
      End Set
    End Property

    Public Property RenderArrayCompact As Boolean Implements IExpression.RenderArrayCompact
      Get
        Return Me.lRenderArrayCompact
      End Get
      Set(value As Boolean)
        If Me.lRenderArrayCompact = value Then Exit Property
        Dim lOpenedByCaller As Boolean = Me.lIsOpen
        Dim lExp As IExpression
        If Not lOpenedByCaller Then Me.Open()

        Me.lRenderArrayCompact = value
        ' Every contained expression receives the same compact setting.
        For Each lExp In Me.expressions
          lExp.RenderArrayCompact = value
        Next

        Me.InvalidateLayout()
        RaiseEvent RenderModeChanged(Me, New System.EventArgs)
        If Not lOpenedByCaller Then Me.Close()
      End Set
    End Property

    Public Property RenderTextMode As RenderTextModeEnum Implements IExpression.RenderTextMode
      Get
        Return Me.lRenderTextMode
      End Get
      Set(value As RenderTextModeEnum)
        If Me.lRenderTextMode = value Then Exit Property
        Me.lRenderTextMode = value

        For Each exp As IExpression In Me.expressions
          exp.RenderTextMode = value
        Next

        If Not Me.atomPrefixComment Is Nothing Then
          ' CType between enums converts by underlying value, so RenderTextModeEnum and
          ' TextRenderer.RenderModeEnum must keep matching numbers.
          Me.atomPrefixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
        End If

        If Not Me.atomSuffixComment Is Nothing Then
          Me.atomSuffixComment.RenderMode = CType(value, TextRenderer.RenderModeEnum)
        End If

        Me.isLayoutUpdated = False
        RaiseEvent RenderModeChanged(Me, New System.EventArgs)

      End Set
    End Property

    Public Property Size As SizeF
      Get
        Return Me.lSize
      End Get
      Friend Set(value As SizeF)
        Me.lSize = value
      End Set
    End Property

    Public ReadOnly Property TableBounds As RectangleF
      Get
        Return Me.lTableBounds
      End Get
    End Property

    Public Property Width As Single
      Get
        Return Me.lSize.Width
      End Get
      Friend Set(value As Single)
        Me.lSize.Width = value
      End Set
    End Property

  End Class
End Namespace
