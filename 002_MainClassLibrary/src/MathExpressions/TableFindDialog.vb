' Searches a Table in one of two ways: by matching each cell's text against the cell search box,
' or by evaluating a Boolean criteria expression once per row, where symbols in the expression
' name columns. Assigning Table attaches a table-bound expression to the query box. The Search
' button fills the results list with CellRange items, and picking one stores it in SelectedRange
' and raises SelectedRangeChanged. Query history lives in the combo box, newest first. It is
' loaded from a settings file in the constructor and written back, capped at 20 entries, when the
' form closes.
Imports System.Windows.Forms

Namespace MathExpressions
Public Class TableFindDialog

    ''' <summary>
    ''' Set only when the user selects an item in the results list, so it stays Nothing until then.
    ''' </summary>
    Private lSelectedRange As Table.CellRange
    Private lTable As Table

    Public Event SelectedRangeChanged As EventHandler

    Public ReadOnly Property SelectedRange() As Table.CellRange
        Get
            Return lSelectedRange
        End Get
    End Property

    Public Property Table() As Table
        Get
            Return lTable
        End Get
        Set(ByVal value As Table)
            ' Assigning Nothing stores it but leaves the query box's previous expression in place.
            lTable = value
            If value IsNot Nothing Then
                tbQueryEx.TextBox.MathExpression = New MainClassLibrary.MathExpressions.Table.tblMathExpression(value)
                ' Binds the new table expression to the table with the ReadOnly member type before
                ' the user starts editing it.
                MathExpression.SetExpressionSystem(tbQueryEx.TextBox.MathExpression, value, ExpressionSystemMemberTypeEnum.ReadOnly)
                tbQueryEx.TextBox.MathExpression.IsUserEditing = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Removes every existing copy of the current text and then inserts it at the top, so the
    ''' history holds no duplicates. The index advances only when nothing is removed, because
    ''' RemoveAt shifts later items down. For example, history ["a","b","a"] with text "a" becomes
    ''' ["b"] and then ["a","b"]. Empty text is ignored.
    ''' </summary>
    Public Sub AddCurrentToHistory()
        If tbQueryEx.TextBox.Text = "" Then Return
        Dim i As Integer
        Do While i < cobHistory.Items.Count
            Dim lItem As String = cobHistory.Items(i)
            If lItem = tbQueryEx.TextBox.Text Then
                cobHistory.Items.RemoveAt(i)
            Else
                i += 1
            End If
        Loop
        cobHistory.Items.Insert(0, tbQueryEx.TextBox.Text)
        cobHistory.SelectedIndex = 0
    End Sub
    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub


    Private Sub bSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSearch.Click
        Dim lErrorMessage As String = ""
        ' Tab 0 is plain cell-text search; any other tab is the expression query.
        If TabControl1.SelectedIndex = 0 Then
            ' searching cell text
            If tbCell.Text = "" Then
                MessageBox.Show(Me, "Blank search string.", "Search Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Dim lMatches As List(Of Table.Cell) = Nothing
            SearchCells(lMatches)
            lbResults.Items.Clear()
            If lMatches.Count = 0 Then
                lblResults.Text = "Results: (0) cells"
                MessageBox.Show(Me, "Search resulted in zero matches.", "No Match", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                If lMatches.Count = 1 Then
                    lblResults.Text = "Results: (1) cell"
                Else
                    lblResults.Text = "Results: (" & lMatches.Count.ToString & ") cells"
                End If
                For Each lCell As Table.Cell In lMatches
                    ' Each matching cell becomes a single-cell range.
                    lbResults.Items.Add(New Table.CellRange(lCell))
                Next
            End If
        Else
            ' Validity is checked first, so SearchQuery only runs on an expression that parsed.
            If Not tbQueryEx.TextBox.MathExpression.IsValid Then
                MessageBox.Show(Me, "Expression invalid" & ControlChars.CrLf + ControlChars.CrLf + "Error message: " & tbQueryEx.TextBox.MathExpression.ValidationLog, "Search Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Dim lMatches As List(Of Table.Row) = Nothing
            If SearchQuery(lErrorMessage, lMatches) Then
                lbResults.Items.Clear()
                If lMatches.Count = 0 Then
                    lblResults.Text = "Results: (0) rows"
                    MessageBox.Show(Me, "Search resulted in zero matches.", "No Match", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    If lMatches.Count = 1 Then
                        lblResults.Text = "Results: (1) row"
                    Else
                        lblResults.Text = "Results: (" & lMatches.Count.ToString & ") rows"
                    End If
                    For Each lRow As Table.Row In lMatches
                        ' Each matching row is shown as a range from its first cell to its last.
                        lbResults.Items.Add(New Table.CellRange(lRow(0), lRow.Cells.Last))
                    Next
                End If
            Else
                MessageBox.Show(Me, "Search failed" & ControlChars.CrLf + ControlChars.CrLf + "Error message: " & lErrorMessage, "Search Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            ' Reached after both a successful and a failed evaluation, but not for an invalid
            ' expression, which returned earlier; cell-text searches are never added to history.
            AddCurrentToHistory()
        End If
    End Sub

    Private Sub cobHistory_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobHistory.SelectionChangeCommitted
        ' Choosing a history entry replaces the query text.
        tbQueryEx.TextBox.Text = cobHistory.SelectedItem
    End Sub

    Private Sub lbResults_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbResults.SelectedIndexChanged
        ' The selected item is converted implicitly to a CellRange; listeners read it through
        ' SelectedRange.
        lSelectedRange = lbResults.SelectedItem
        RaiseEvent SelectedRangeChanged(Me, e)
    End Sub
    Public Sub New()
        InitializeComponent()
        ' History is loaded before the form is first shown.
        ReadHistory()
    End Sub
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' History is saved before the base class raises FormClosing.
        WriteHistory()
        MyBase.OnFormClosing(e)
    End Sub
    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' Moves the mouse pointer to the results list's top-left corner, converted to screen
        ' coordinates, then gives focus to the cell search box.
        System.Windows.Forms.Cursor.Position = Me.PointToScreen(lbResults.Location)
        tbCell.Focus()
        MyBase.OnShown(e)
    End Sub
    ''' <summary>
    ''' Walks the subexpression tree recursively and points every atom whose symbol equals sd.Symbol
    ''' at sd, so a later SetConstant on sd changes the value those atoms yield during evaluation.
    ''' Arrays and parentheticals recurse into their children; compounds recurse into base, exponent
    ''' and denominator; functions recurse into their arguments, exponent and denominator. Other
    ''' subexpression types are left untouched.
    ''' </summary>
    Private Shared Sub PropagateLocalSymbol(ByVal sd As SymbolDefinition, ByVal sx As Subexpression)
        Select Case sx.SubexpressionType
            Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
                For Each lSubexpression As Subexpression In CType(sx, SubexpressionParenthetical)
                    PropagateLocalSymbol(sd, lSubexpression)
                Next
            Case SubexpressionTypeEnum.Atom
                Dim lAtom As Atom = CType(sx, SubexpressionAtom).Atom
                If lAtom.Symbol = sd.Symbol Then
                    If lAtom.AtomType <> AtomTypeEnum.Symbol Then
                        ' A non-symbol atom carrying the same symbol is replaced by a symbol atom
                        ' with the same parent expression, so that it can hold a SymbolDef.
                        CType(sx, SubexpressionAtom).Atom = New AtomSymbol(sx.ParentExpression, CType(sx, SubexpressionAtom).Atom.Symbol)
                    End If
                    CType(CType(sx, SubexpressionAtom).Atom, AtomSymbol).SymbolDef = sd
                End If
            Case SubexpressionTypeEnum.Compound
                PropagateLocalSymbol(sd, CType(sx, SubexpressionCompound).BaseExpression)
                If CType(sx, SubexpressionCompound).ExponentExpression IsNot Nothing Then PropagateLocalSymbol(sd, CType(sx, SubexpressionCompound).ExponentExpression)
                If CType(sx, SubexpressionCompound).DenominatorExpression IsNot Nothing Then PropagateLocalSymbol(sd, CType(sx, SubexpressionCompound).DenominatorExpression)
            Case SubexpressionTypeEnum.Function
                Dim lAtom As AtomFunction = CType(CType(sx, SubexpressionFunction).BaseExpression.Atom, AtomFunction)
                ' A function defined by an expression is rebound to sd's assigning expression only
                ' when sd is a functional-expression definition for the same symbol.
                If lAtom.IsDefinedByExpression AndAlso sd.AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression AndAlso lAtom.Symbol = sd.Symbol Then
                    CType(sx, SubexpressionFunction).FunctionMetadata = New FunctionMetadata(sd.AssigningExpression)
                    lAtom.DefiningExpression = sd.AssigningExpression
                End If
                For Each lSubexpression As Subexpression In CType(sx, SubexpressionFunction).ParentheticalExpression
                    PropagateLocalSymbol(sd, lSubexpression)
                Next
                If CType(sx, SubexpressionFunction).ExponentExpression IsNot Nothing Then PropagateLocalSymbol(sd, CType(sx, SubexpressionFunction).ExponentExpression)
                If CType(sx, SubexpressionFunction).DenominatorExpression IsNot Nothing Then PropagateLocalSymbol(sd, CType(sx, SubexpressionFunction).DenominatorExpression)
        End Select
    End Sub
    Public Sub ReadHistory()
        Dim lFilepath As String = ""
        ' Existing items are cleared only when a settings file exists; otherwise the designer's
        ' list is kept.
        If ControlExtensions.HasSettingsFile(Me, "History", lFilepath) Then
            Dim lRdr As New IO1.Rdr(lFilepath)
            IO1.ReadUntil(lRdr, "<<BeginList")
            cobHistory.Items.Clear()
            lRdr.ReadBlankLines()
            Dim lString As String = lRdr.ReadBlankLines
            ' The count is the text after "=" on the line WriteHistory writes as "Count = n";
            ' Integer.Parse tolerates the surrounding spaces.
            Dim lCount As Integer = Integer.Parse(lString.Split("="c)(1))
            For lIndex As Integer = 1 To lCount
                lString = lRdr.ReadLine
                ' Blank lines are skipped, so fewer than Count entries can be loaded.
                If lString <> "" Then cobHistory.Items.Add(lString)
            Next
            lRdr.Close()
            If cobHistory.Items.Count > 0 Then cobHistory.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Scans row by row and then cell by cell, so matches come out in row order and then column
    ''' order; tbCell decides what counts as a match.
    ''' </summary>
    Private Sub SearchCells(ByRef matches As List(Of Table.Cell))
        Dim lTable As Table = Me.lTable
        matches = New List(Of Table.Cell)
        For Each lRow As Table.Row In lTable.Rows
            For Each lCell As Table.Cell In lRow.Cells
                If tbCell.IsMatch(lCell.Text) Then
                    matches.Add(lCell, False)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns False with errorMessage set on the first undefined column, evaluation failure or
    ''' non-Boolean result, in which case matches may be missing or partly filled. Each distinct
    ''' column symbol is bound once, and then each row loads its cell values into those bindings and
    ''' evaluates the criteria. For example, with criteria x&gt;3 and column x holding 5, x becomes
    ''' 5, the result is True and the row is added.
    ''' </summary>
    Private Function SearchQuery(ByRef errorMessage As String, ByRef matches As List(Of Table.Row)) As Boolean

        Dim lTable As Table = Me.lTable
        Dim lCriteria As SubexpressionOperand = tbQueryEx.TextBox.MathExpression.subexpressionMain

        'Check for undefined columns
        Dim lSymbols As New UniqueList(Of String)
        Subexpression.FindSymbolsInvoked(tbQueryEx.TextBox.MathExpression.subexpressionMain, lSymbols, Nothing)
        Dim lSymbolDefs As New Dictionary(Of Integer, SymbolDefinition)
        For Each lSymbol As String In lSymbols
            If Not lTable.IsColumnSymbol(lSymbol) Then
                errorMessage = "Column '" & lSymbol & "' not found."
                Return False
            End If
            Dim lSymbolDef As New SymbolDefinition(lSymbol)
            PropagateLocalSymbol(lSymbolDef, lCriteria)
            ' Keyed by column index, so the row loop can fetch each referenced cell directly.
            lSymbolDefs.Add(lTable.Columns(lSymbol).Index, lSymbolDef)
        Next
        matches = New List(Of Table.Row)
        Dim lErrorMessage As String = ""
        ' Reused for every row; each Evaluate call overwrites it.
        Dim lResult As New GeneralValue
        For lRowIndex As Integer = 0 To lTable.Rows.Count - 1
            For Each lColumnIndex As Integer In lSymbolDefs.Keys
                Dim lCell As Table.Cell = lTable(lRowIndex, lColumnIndex)
                ' A row with an empty cell in any referenced column is skipped without evaluation,
                ' so it can never match or raise an evaluation error.
                If lCell.Value.ValueType = ValueTypeEnum.None Then GoTo NextRow
                SymbolDefinition.SetConstant(lSymbolDefs(lColumnIndex), lCell.Value)
            Next
            If Not lCriteria.Evaluate(lResult, lErrorMessage) Then
                errorMessage = "Criteria expression could not be evaluated: " & lErrorMessage
                Return False
            End If
            If lResult.ValueType <> ValueTypeEnum.Boolean Then
                errorMessage = "Criteria expression does not evaluate to a Boolean."
                Return False
            End If
            If lResult.Boolean Then matches.Add(lTable.Rows(lRowIndex), False)
NextRow:
        Next
        Return True

    End Function
    Public Sub WriteHistory()
        ' With an empty history nothing is written, so any existing file is kept.
        If cobHistory.Items.Count = 0 Then Return
        Dim lFilepath As String = ""
        If ControlExtensions.GetSettingsFilePath(Me, "History", lFilepath) Then
            Dim lStreamWriter As New System.IO.StreamWriter(lFilepath)
            lStreamWriter.WriteLine("<<BeginList")
            lStreamWriter.WriteLine("Version = 1")
            ' Only the first 20 entries are saved, which are the 20 most recent because new
            ' queries are inserted at index 0. For example, with 25 entries the file records Count
            ' = 20 followed by entries 0 through 19.
            lStreamWriter.WriteLine("Count = " & Math.Min(20, cobHistory.Items.Count).ToString)
            For lIndex As Integer = 0 To Math.Min(20, cobHistory.Items.Count) - 1
                lStreamWriter.WriteLine(cobHistory.Items(lIndex))
            Next
            lStreamWriter.WriteLine(">>EndList")
            lStreamWriter.Close()
        End If
    End Sub

End Class
End Namespace
