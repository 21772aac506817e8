' A Windows Forms explorer for an expression system and its satellite systems: it lists symbol
' definitions and expressions, and for the current pick it shows the assignment, a text log, the
' symbols it depends on and everything that depends on it. Selection runs through three
' properties, SelectedExpressionSystem, SelectedSymbol and SelectedExpression, which set one
' another; re-entry guards and three suppress flags stop them looping, clearing each other or
' recording history twice. Each ordinary selection pushes the previous symbol or expression onto a
' back stack and empties the fore stack. The nested StackButton walks those stacks like browser
' history. UpdateForSelectedXS does nothing until GlobalXS is set, and closing the form sets
' GlobalXS back to Nothing.
Imports MainClassLibrary.MathExpressions.MathExpression

Namespace MathExpressions
Public Class ExpressionSystemExplorerForm
    Inherits Form

    ''' <summary>
    ''' A button bound to one of the owning form's two history stacks. A press steps one entry at
    ''' once. Keeping the pointer on it for 500 ms opens a list of the whole stack, so the user can
    ''' jump several steps. frm and isBackStack must be set before use, which the form's constructor
    ''' does.
    ''' </summary>
    Private Class StackButton
        Inherits Button

        ''' <summary>
        ''' Owning form; this nested class reads and writes its private stacks, selection fields and
        ''' suppress flags directly.
        ''' </summary>
        Friend frm As ExpressionSystemExplorerForm

        ''' <summary>
        ''' Pop-up list while it is open; set back to Nothing when it hides, so a later press only
        ''' hides a list that is still shown.
        ''' </summary>
        Private floatingLB As FloatingButtonListBox

        ''' <summary>
        ''' True makes this the Back button, which pops from backStack and pushes onto foreStack;
        ''' False swaps the two roles.
        ''' </summary>
        Friend isBackStack As Boolean

        ''' <summary>
        ''' Hover timer; Timers.Timer raises Elapsed on a thread-pool thread, so tmr_Elapsed
        ''' marshals to the UI thread.
        ''' </summary>
        Private tmr As New Timers.Timer()

        ''' <summary>
        ''' Runs when the pop-up closes. It detaches itself first so the list is not handled twice,
        ''' and it only moves through history when the user confirmed a choice.
        ''' </summary>
        Private Sub FloatingList_Hidden(sender As Object, e As EventArgs)
            With DirectCast(sender, FloatingButtonListBox)
                RemoveHandler .Hidden, AddressOf FloatingList_Hidden
                floatingLB = Nothing

                If .DialogResult = DialogResult.OK Then
                    Dim n As Integer
                    Dim stk1 As Stack(Of Object)
                    Dim stk2 As Stack(Of Object)

                    ' stk1 is the stack being walked and stk2 receives the skipped entries, so one
                    ' body serves both directions.
                    If isBackStack Then
                        stk1 = frm.backStack
                        stk2 = frm.foreStack
                    Else
                        stk1 = frm.foreStack
                        stk2 = frm.backStack
                    End If

                    ' The list was filled by enumerating the stack, which yields the top entry
                    ' first, so index 0 is the nearest step. Choosing index n moves the shown entry
                    ' and n entries across and pops the next one. For example, with a back stack of
                    ' [C, B, A] (top first) while D is shown, choosing A pushes D, C and then B onto
                    ' the fore stack and selects A, so going forward then reaches B, C and D.
                    n = .ListBox.SelectedIndex

                    ' The symbol wins over the expression because selecting a symbol also selects
                    ' its assigning expression; pushing the symbol is enough to bring both back
                    ' later.
                    If frm.lSelectedSymbol IsNot Nothing Then
                        stk2.Push(frm.lSelectedSymbol)
                    ElseIf frm.lSelectedExpression IsNot Nothing Then
                        stk2.Push(frm.lSelectedExpression)
                    End If

                    For ni = 0 To n - 1
                        stk2.Push(stk1.Pop)
                    Next

                    ' Keeps the setters below from pushing the current item and clearing the fore
                    ' stack, which would undo the reordering just made.
                    frm.suppressStack = True

                    Dim ob As Object = stk1.Pop()
                    Dim t As Type = ob.GetType()

                    ' Stack entries are symbols or expressions; anything that is not a
                    ' SymbolDefinition goes to SelectedExpression.
                    If GetType(SymbolDefinition).IsAssignableFrom(t) Then
                        frm.SelectedSymbol = ob
                    Else
                        frm.SelectedExpression = ob
                    End If

                    ' Both stacks changed, so both buttons are re-enabled from their counts.
                    frm.bBack.Enabled = frm.backStack.Count > 0
                    frm.bFore.Enabled = frm.foreStack.Count > 0
                    frm.suppressStack = False
                End If
            End With
        End Sub

        ''' <summary>
        ''' AutoReset False makes the timer fire once per hover, 500 ms after the pointer enters.
        ''' </summary>
        Public Sub New()
            tmr.AutoReset = False
            tmr.Interval = 500
            AddHandler tmr.Elapsed, AddressOf tmr_Elapsed
        End Sub

        ''' <summary>
        ''' Performs one history step on press. Stopping the timer and hiding an open list keeps the
        ''' pop-up from appearing during or after the step. Pop on an empty Stack throws
        ''' InvalidOperationException, so this relies on the button being disabled while its stack
        ''' is empty; the Enabled updates below keep that in step with the counts.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
            tmr.Stop()
            If floatingLB IsNot Nothing Then floatingLB.Hide()

            ' Navigation must not record itself as a new selection, so the setters skip their
            ' history bookkeeping while this is set.
            frm.suppressStack = True

            If isBackStack Then
                ' The shown item moves to the opposite stack before popping, so stepping back and
                ' then forward returns to the same item.
                If frm.lSelectedSymbol IsNot Nothing Then
                    frm.foreStack.Push(frm.lSelectedSymbol)
                ElseIf frm.lSelectedExpression IsNot Nothing Then
                    frm.foreStack.Push(frm.lSelectedExpression)
                End If
                frm.bFore.Enabled = frm.foreStack.Count > 0

                Dim ob As Object = frm.backStack.Pop()
                frm.bBack.Enabled = frm.backStack.Count > 0

                If GetType(SymbolDefinition).IsAssignableFrom(ob.GetType()) Then
                    frm.SelectedSymbol = ob
                ElseIf GetType(IExpression).IsAssignableFrom(ob.GetType()) Then
                    frm.SelectedExpression = ob
                Else
                    Throw New Exception()
                End If
                frm.suppressStack = False
            Else
                If frm.lSelectedSymbol IsNot Nothing Then
                    frm.backStack.Push(frm.lSelectedSymbol)
                ElseIf frm.lSelectedExpression IsNot Nothing Then
                    frm.backStack.Push(frm.lSelectedExpression)
                End If
                frm.bBack.Enabled = frm.backStack.Count > 0

                Dim ob As Object = frm.foreStack.Pop()
                frm.bFore.Enabled = frm.foreStack.Count > 0

                If GetType(SymbolDefinition).IsAssignableFrom(ob.GetType()) Then
                    frm.SelectedSymbol = ob
                ElseIf GetType(IExpression).IsAssignableFrom(ob.GetType()) Then
                    frm.SelectedExpression = ob
                Else
                    Throw New Exception()
                End If
            End If
            frm.suppressStack = False

            ' The base call comes after the step, so the usual mouse and click events still
            ' follow.
            MyBase.OnMouseDown(mevent)
        End Sub

        ''' <summary>
        ''' Entering starts the hover countdown; leaving within 500 ms stops it, so the list only
        ''' opens on a deliberate hover.
        ''' </summary>
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            tmr.Start()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            tmr.Stop()
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>
        ''' Fills a FloatingButtonListBox by enumerating the stack, which yields the top entry
        ''' first, so index 0 is the nearest step. Nothing is shown when the stack is empty. The
        ''' list is anchored to the button and fitted below its lower-right corner in screen
        ''' coordinates.
        ''' </summary>
        Private Sub ShowFloatingList()
            Dim stk As Stack(Of Object)

            If isBackStack Then
                If frm.backStack.Count = 0 Then Exit Sub
                stk = frm.backStack
            Else
                If frm.foreStack.Count = 0 Then Exit Sub
                stk = frm.foreStack
            End If

            Dim flb As New FloatingButtonListBox
            floatingLB = flb
            flb.Font = New Font("Courier New", 8.25)

            Dim ob As Object

            For Each ob In stk
                flb.ListBox.Items.Add(ob)
            Next

            AddHandler flb.Hidden, AddressOf FloatingList_Hidden
            ' Bounds and Right/Bottom are relative to the parent control, so the parent converts
            ' them to screen coordinates for the pop-up.
            flb.Show(frm, Parent.RectangleToScreen(Bounds),
                      flb.GetFittedBounds(Parent.PointToScreen(New Point(Right, Bottom)), 20, HorizontalAlignmentEnum.Right))
        End Sub

        ''' <summary>
        ''' Elapsed arrives off the UI thread; Invoke runs ShowFloatingList on the thread that owns
        ''' the button before any control is touched.
        ''' </summary>
        Private Sub tmr_Elapsed(sender As Object, e As EventArgs)
            Invoke(New IO1.GenericDelegate(AddressOf ShowFloatingList))
        End Sub

    End Class

    ''' <summary>
    ''' Earlier selections, each a SymbolDefinition or an expression, most recent on top.
    ''' </summary>
    Private backStack As New Stack(Of Object)

    ''' <summary>
    ''' Entries stepped back over; any selection made outside history navigation empties it.
    ''' </summary>
    Private foreStack As New Stack(Of Object)

    ''' <summary>
    ''' Root system; its SatelliteSystems are listed beside it in the combo box and, in all-systems
    ''' mode, in the lists.
    ''' </summary>
    Private lGlobalXS As ExpressionSystem

    ''' <summary>
    ''' Re-entry guard: SelectedSymbol and SelectedExpression call each other, and setting a list
    ''' box's SelectedItem calls the setter again through SelectedIndexChanged.
    ''' </summary>
    Private isSelectingExpression As Boolean

    ''' <summary>
    ''' Re-entry guard for SelectedSymbol, with the same purpose as isSelectingExpression.
    ''' </summary>
    Private isSelectingSymbol As Boolean

    Private lSelectedExpression As IExpression

    Private lSelectedExpressionSystem As ExpressionSystem

    Private lSelectedSymbol As SymbolDefinition

    ''' <summary>
    ''' When set, the setters raise no change notifications; used while one setter clears the other
    ''' selection internally, and during refresh.
    ''' </summary>
    Private suppressSelectionChange As Boolean

    ''' <summary>
    ''' When set, a setter does not clear the other kind of selection. It is used when both belong
    ''' together, such as a symbol and its assigning expression, or an item and the system that owns
    ''' it.
    ''' </summary>
    Private suppressNullifySelected As Boolean

    ''' <summary>
    ''' When set, the setters neither push onto backStack nor clear foreStack.
    ''' </summary>
    Private suppressStack As Boolean

    ''' <summary>
    ''' Connects the two designer-created StackButton controls to this form and gives each its
    ''' direction.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        bBack.frm = Me
        bBack.isBackStack = True

        bFore.frm = Me
        bFore.isBackStack = False
    End Sub

    ''' <summary>
    ''' Replaces the root system. It clears the selection and labels, then fills the combo box with
    ''' the root and its satellites and selects the root, which loads the lists. Setting Nothing
    ''' clears the selected system, which also detaches the Evaluated handler.
    ''' </summary>
    Property GlobalXS As ExpressionSystem
        Get
            Return lGlobalXS
        End Get
        Set(value As ExpressionSystem)
            ' Nothing is selected yet when no system was set, so the clearing step is only needed
            ' on a replacement.
            If lGlobalXS IsNot Nothing Then SelectedSymbol = Nothing

            cobExpressionSystem.Items.Clear()
            lblSymbol.Text = "(select symbol)"
            lblSymbolInfo.Text = "(select symbol)"
            lblExpression.Text = "(select expression)"

            lGlobalXS = value

            If lGlobalXS Is Nothing Then
                SelectedExpressionSystem = Nothing
            Else
                ' History starts empty for each new root system.
                backStack.Clear()
                bBack.Enabled = backStack.Count > 0

                foreStack.Clear()
                bFore.Enabled = foreStack.Count > 0

                cobExpressionSystem.Items.Add(lGlobalXS)
                For Each xs In lGlobalXS.SatelliteSystems
                    cobExpressionSystem.Items.Add(xs)
                Next

                SelectedExpressionSystem = lGlobalXS
            End If
        End Set
    End Property

    ''' <summary>
    ''' Selects an expression. In order, it records history, clears the symbol, stores the value,
    ''' selects the symbol it assigns, switches to its system, syncs the list box, updates the
    ''' labels, rebuilds the dependencies and notifies listeners. The setter takes
    ''' IAssigningExpression, but the stored field and stack entries are typed IExpression.
    ''' </summary>
    Property SelectedExpression As IAssigningExpression
        Get
            Return lSelectedExpression
        End Get
        Set(value As IAssigningExpression)
            ' The guard breaks the cycle where this setter selects the assigned symbol, and that
            ' symbol's setter tries to select its assigning expression again.
            If isSelectingExpression Then Exit Property
            If lSelectedExpression Is value Then Exit Property
            isSelectingExpression = True

            ' The item being left is recorded; the symbol wins over the expression, as in
            ' StackButton.
            If Not suppressStack Then
                foreStack.Clear()
                bFore.Enabled = foreStack.Count > 0

                If lSelectedSymbol IsNot Nothing Then
                    backStack.Push(lSelectedSymbol)
                ElseIf lSelectedExpression IsNot Nothing Then
                    backStack.Push(lSelectedExpression)
                End If
                bBack.Enabled = backStack.Count > 0
            End If

            ' All three flags are set around the nested call, so clearing the symbol adds no
            ' history, raises no event and does not clear this expression in turn.
            If Not suppressNullifySelected Then
                suppressStack = True
                suppressSelectionChange = True
                suppressNullifySelected = True
                SelectedSymbol = Nothing
                suppressSelectionChange = False
                suppressNullifySelected = False
                suppressStack = False
            End If

            lSelectedExpression = value

            ' The normal exit at the end is skipped here, so the re-entry guard is reset on this
            ' path.
            If lSelectedExpression Is Nothing Then
                lblExpression.Text = "(no expression selected)"
                lbExpressions.ClearSelected()
                isSelectingExpression = False
                Exit Property
            End If

            ' When the expression assigns a symbol, that symbol is selected too.
            ' isSelectingExpression is still True, so the symbol setter's attempts to clear or
            ' reselect the expression return at once, and both stay selected.
            If value.ExpressionType = ExpressionTypeEnum.MathExpression Then
                Dim me0 As MathExpression = lSelectedExpression
                If me0.SymbolDefAssigned IsNot Nothing Then
                    suppressStack = True
                    SelectedSymbol = me0.SymbolDefAssigned
                    suppressStack = False
                End If
            ElseIf value.ExpressionType = ExpressionTypeEnum.Table Then
                Dim t As Table = lSelectedExpression
                If t.SymbolDefAssigned IsNot Nothing Then
                    suppressStack = True
                    SelectedSymbol = t.SymbolDefAssigned
                    suppressStack = False
                End If
            End If

            ' suppressNullifySelected keeps this selection while the system changes. The system
            ' setter reloads the lists through UpdateForSelectedXS, which also empties both
            ' history stacks.
            If lSelectedExpression.ExpressionSystem IsNot lSelectedExpressionSystem Then
                suppressNullifySelected = True
                SelectedExpressionSystem = lSelectedExpression.ExpressionSystem
                suppressNullifySelected = False
            End If

            ' Expressions that assign a symbol are never listed by UpdateForSelectedXSSingle, so
            ' the Contains check leaves those unselected in lbExpressions.
            If lbExpressions.SelectedItem IsNot lSelectedExpression AndAlso
                lbExpressions.Items.Contains(lSelectedExpression) Then
                lbExpressions.SelectedItem = lSelectedExpression
            End If

            lblExpressionTitle.Text = "Expression"
            lblExpression.Text = lSelectedExpression.ToString()

            ' The list is emptied first because FindDependencies uses its contents as the visited
            ' set.
            lbDependencies.Items.Clear()
            FindDependencies(lSelectedExpression)

            If Not suppressSelectionChange Then OnSelectedExpressionChanged(New EventArgs)

            isSelectingExpression = False
        End Set
    End Property

    ''' <summary>
    ''' Switches the browsed system. It moves the Evaluated subscription and clears both selections
    ''' unless suppressed. It reloads the lists and syncs the combo box. The handler is attached
    ''' only when "all systems" is unchecked.
    ''' </summary>
    Property SelectedExpressionSystem As ExpressionSystem
        Get
            Return lSelectedExpressionSystem
        End Get
        Set(value As ExpressionSystem)
            ' Setting the same system does nothing, which is why bRefresh_Click sets Nothing
            ' first.
            If lSelectedExpressionSystem Is value Then Exit Property
            If lSelectedExpressionSystem IsNot Nothing Then RemoveHandler lSelectedExpressionSystem.Evaluated, AddressOf ExpressionSystem_Evaluated
            lSelectedExpressionSystem = value

            If Not suppressNullifySelected Then
                suppressStack = True
                suppressSelectionChange = True
                suppressNullifySelected = True
                SelectedSymbol = Nothing
                suppressSelectionChange = False
                suppressNullifySelected = False
                suppressStack = False
            End If

            ' In all-systems mode the lists already cover every system, and the combo box only
            ' tracks the current one.
            If chkbAllXS.Checked Then
                UpdateForSelectedXS()

                If cobExpressionSystem.SelectedItem IsNot lSelectedExpressionSystem Then
                    cobExpressionSystem.SelectedItem = lSelectedExpressionSystem
                End If
            Else
                If lSelectedExpressionSystem Is Nothing Then
                    If Not chkbAllXS.Checked Then
                        lbExpressions.Items.Clear()
                        lbSymbols.Items.Clear()
                        cobExpressionSystem.SelectedItem = Nothing
                    End If
                Else
                    UpdateForSelectedXS()

                    If cobExpressionSystem.SelectedItem IsNot lSelectedExpressionSystem Then
                        cobExpressionSystem.SelectedItem = lSelectedExpressionSystem
                    End If

                    ' Once this system is evaluated, Refresh is enabled so the user can reload the
                    ' lists and log.
                    AddHandler lSelectedExpressionSystem.Evaluated, AddressOf ExpressionSystem_Evaluated
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Selects a symbol. It records history, clears the expression, then rebuilds the labels, the
    ''' text log and the three lists. The expression shown depends on the assignment type. It
    ''' notifies listeners of both changes, since the expression may change as well.
    ''' </summary>
    Property SelectedSymbol As SymbolDefinition
        Get
            Return lSelectedSymbol
        End Get
        Set(value As SymbolDefinition)
            ' Setting the same symbol does nothing; the re-entry guard then stops the nested calls
            ' made from SelectedExpression.
            If lSelectedSymbol Is value Then Exit Property
            If isSelectingSymbol Then Exit Property
            isSelectingSymbol = True

            If Not suppressStack Then
                foreStack.Clear()
                bFore.Enabled = foreStack.Count > 0

                If lSelectedSymbol IsNot Nothing Then
                    backStack.Push(lSelectedSymbol)
                ElseIf lSelectedExpression IsNot Nothing Then
                    backStack.Push(lSelectedExpression)
                End If
                bBack.Enabled = backStack.Count > 0
            End If

            ' The expression is cleared first; below, the symbol's assigning expression may be
            ' selected again. SelectedExpression leaves the symbol alone there because
            ' isSelectingSymbol is still True.
            If Not suppressNullifySelected Then
                suppressStack = True
                suppressSelectionChange = True
                suppressNullifySelected = True
                SelectedExpression = Nothing
                suppressSelectionChange = False
                suppressNullifySelected = False
                suppressStack = False
            End If

            lSelectedSymbol = value
            lblExpressionTitle.Text = "Assigned by"
            lbDependents.Items.Clear()
            lbDependencies.Items.Clear()
            lbAssigningExpressions.Items.Clear()

            If lSelectedSymbol Is Nothing Then
                lbSymbols.ClearSelected()
                lblSymbol.Text = "(no symbol selected)"
                lblSymbolInfo.Text = "(no symbol selected)"
                lblExpression.Text = "(no expression selected)"
            Else
                With lSelectedSymbol

                    ' A symbol from another system switches the browsed system without clearing
                    ' this selection; the lists reload and history empties, as in
                    ' SelectedExpression.
                    If .ExpressionSystem IsNot lSelectedExpressionSystem Then
                        suppressNullifySelected = True
                        SelectedExpressionSystem = lSelectedSymbol.ExpressionSystem
                        suppressNullifySelected = False
                    End If

                    If lbSymbols.SelectedItem IsNot lSelectedSymbol AndAlso
                        lbSymbols.Items.Contains(lSelectedSymbol) Then
                        lbSymbols.SelectedItem = lSelectedSymbol
                    End If

                    lblSymbol.Text = lSelectedSymbol.ToString()

                    With lSelectedSymbol
                        ' Text for lblSymbolInfo; for an evaluated math symbol it reads the
                        ' symbol, "Evaluated", "Value: …", then "Validation log: …", each on its
                        ' own line.
                        Dim log As String = .ToString() & vbLf

                        If .AssignmentType = SymbolAssignmentTypeEnum.None Then
                            lblExpression.Text = "Not assigned"
                            If .AssigningExpressionCount = 0 Then
                                log &= "No assigning expressions." & vbLf
                            End If
                            SelectedExpression = Nothing
                        Else
                            ' Constant, object and not-evaluable symbols show a description and
                            ' have no selected expression. A FunctionalExpression is shown but not
                            ' evaluated. Every other type (Case Else) is evaluated first, so its
                            ' value can appear in the log.
                            Select Case .AssignmentType
                                Case SymbolAssignmentTypeEnum.Constant,
                                    SymbolAssignmentTypeEnum.IConstant,
                                    SymbolAssignmentTypeEnum.ObjectReference,
                                    SymbolAssignmentTypeEnum.ObjectProperty
                                    lblExpression.Text = .AssignmentType.ToString()
                                    SelectedExpression = Nothing
                                    Exit Select
                                Case SymbolAssignmentTypeEnum.NotEvaluable
                                    lblExpression.Text = .ValidationLog
                                    SelectedExpression = Nothing
                                    Exit Select
                                Case SymbolAssignmentTypeEnum.FunctionalExpression
                                    lblExpression.Text = .AssigningExpression.ToString()
                                    SelectedExpression = .AssigningExpression
                                    Exit Select
                                Case Else
                                    If .Evaluate() Then
                                        log &= "Evaluated" & vbLf
                                        log &= "Value: " & .Value.ToString() & vbLf
                                    Else
                                        log &= "Not Evaluated" & vbLf
                                    End If

                                    lblExpression.Text = .AssigningExpression.ToString()
                                    SelectedExpression = .AssigningExpression
                                    Exit Select
                            End Select
                        End If

                        log &= "Validation log: " & .ValidationLog & vbLf

                        ' The SymbolDefinition overloads are used here, so the symbol's assignment
                        ' type decides what appears.
                        FindDependencies(lSelectedSymbol)
                        FindDependents(lSelectedSymbol)

                        ' The assigning-expressions list is filled only when there is more than
                        ' one, since a single one is already shown as the expression.
                        If .AssigningExpressionCount > 1 Then
                            log &= vbLf
                            log &= "Assigning Expressions" & vbLf
                            For Each x In .AssigningExpressions
                                lbAssigningExpressions.Items.Add(x)
                                log &= x.ToString() & vbLf
                            Next
                            log &= vbLf
                        End If

                        If .Link IsNot Nothing Then
                            log &= "Linked to a global symbol"
                        End If

                        lblSymbolInfo.Text = log
                    End With
                End With
            End If

            If Not suppressSelectionChange Then
                OnSelectedExpressionChanged(New EventArgs)
                OnSelectedSymbolChanged(New EventArgs)
            End If
            isSelectingSymbol = False
        End Set
    End Property

    ''' <summary>
    ''' Reloads the lists after an evaluation by re-selecting the current system. It then restores
    ''' the earlier symbol or expression if the system still holds it; if not, it only raises the
    ''' change notifications, because the selection was cleared. History is emptied and the button
    ''' disabled until the next Evaluated event.
    ''' </summary>
    Private Sub bRefresh_Click(sender As Object, e As EventArgs) Handles bRefresh.Click
        Dim sd As SymbolDefinition = lSelectedSymbol
        Dim ex As IExpression = lSelectedExpression
        Dim xs As ExpressionSystem = lSelectedExpressionSystem

        ' With notifications suppressed, a restored selection raises none, since it is unchanged;
        ' they are raised only when the earlier item is gone.
        suppressSelectionChange = True
        SelectedExpressionSystem = Nothing 'done as a workararound to set the same selected XS
        SelectedExpressionSystem = xs

        If sd IsNot Nothing Then
            If xs.HasSymbolLocalOnly(sd.Symbol) Then
                SelectedSymbol = sd
            Else
                OnSelectedExpressionChanged(New EventArgs)
                OnSelectedSymbolChanged(New EventArgs)
            End If
        ElseIf ex IsNot Nothing Then
            If xs.HasExpression(ex) Then
                SelectedExpression = ex
            Else
                OnSelectedExpressionChanged(New EventArgs)
            End If
        End If

        suppressSelectionChange = False

        ClearStacks()

        bRefresh.Enabled = False
    End Sub

    ''' <summary>
    ''' In all-systems mode the combo box is disabled, because every system is already listed.
    ''' </summary>
    Private Sub chkbAllXS_CheckedChanged(sender As Object, e As EventArgs) Handles chkbAllXS.CheckedChanged
        cobExpressionSystem.Enabled = Not chkbAllXS.Checked

        UpdateForSelectedXS()
    End Sub

    Private Sub chkbShowBlankExpressions_CheckedChanged(sender As Object, e As EventArgs) Handles chkbShowBlankExpressions.CheckedChanged
        UpdateForSelectedXS()
    End Sub

    Private Sub chkbShowUnassignedSymbols_CheckedChanged(sender As Object, e As EventArgs) Handles chkbShowUnassignedSymbols.CheckedChanged
        UpdateForSelectedXS()
    End Sub

    ''' <summary>
    ''' Empties both history stacks and disables both buttons.
    ''' </summary>
    Private Sub ClearStacks()
        backStack.Clear()
        bBack.Enabled = backStack.Count > 0

        foreStack.Clear()
        bFore.Enabled = foreStack.Count > 0
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted fires only for user choices, not when the setter assigns
    ''' SelectedItem, so no loop forms.
    ''' </summary>
    Private Sub cobExpressionSystem_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobExpressionSystem.SelectionChangeCommitted
        SelectedExpressionSystem = cobExpressionSystem.SelectedItem
    End Sub

    ''' <summary>
    ''' Enables Refresh; the lists are not rebuilt until the user asks for it.
    ''' </summary>
    Private Sub ExpressionSystem_Evaluated(sender As Object, e As EventArgs)
        bRefresh.Enabled = True
    End Sub

    ''' <summary>
    ''' Collects all dependents, direct and indirect, into lbDependents. The list contents act as
    ''' the visited set, so shared dependents and cycles are added once. For example, if expression
    ''' x uses a and assigns b, and y uses b, the list gets x and then y.
    ''' </summary>
    Private Sub FindDependents(sd As SymbolDefinition)

        For Each dx In sd.DependentExpressions
            If Not lbDependents.Items.Contains(dx) Then
                lbDependents.Items.Add(dx)
                FindDependentsRecursive(dx)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses by runtime type. An expression continues through the symbol it assigns, and one that
    ''' assigns none ends the branch. A SymbolLink continues through its dependent symbol, and a
    ''' DependencySymbolAsText through its symbol. A SymbolDefinition continues through its own
    ''' dependents.
    ''' </summary>
    Private Sub FindDependentsRecursive(dx As IDependentOnSymbol)
        Dim t As Type = dx.GetType()

        If GetType(IExpression).IsAssignableFrom(t) Then
            Dim x As IExpression = dx

            Select Case x.ExpressionType
                Case ExpressionTypeEnum.MathExpression
                    With DirectCast(x, MathExpression)
                        If .SymbolDefAssigned Is Nothing Then Exit Sub

                        For Each dx0 In .SymbolDefAssigned.DependentExpressions
                            If Not lbDependents.Items.Contains(dx0) Then
                                lbDependents.Items.Add(dx0)
                                FindDependentsRecursive(dx0)
                            End If
                        Next
                    End With
                Case ExpressionTypeEnum.ObjRefExpression
                    With DirectCast(x, ObjRefExpression)
                        If .SymbolDefAssigned Is Nothing Then Exit Sub

                        For Each dx0 In .SymbolDefAssigned.DependentExpressions
                            If Not lbDependents.Items.Contains(dx0) Then
                                lbDependents.Items.Add(dx0)
                                FindDependentsRecursive(dx0)
                            End If
                        Next
                    End With
                Case ExpressionTypeEnum.Table
                    With DirectCast(x, Table)
                        If .SymbolDefAssigned Is Nothing Then Exit Sub

                        For Each dx0 In .SymbolDefAssigned.DependentExpressions
                            If Not lbDependents.Items.Contains(dx0) Then
                                lbDependents.Items.Add(dx0)
                                FindDependentsRecursive(dx0)
                            End If
                        Next
                    End With
            End Select
        ElseIf GetType(SymbolDefinition.SymbolLink).IsAssignableFrom(t) Then
            Dim us As SymbolDefinition.SymbolLink = dx

            For Each dx0 In DirectCast(dx, SymbolDefinition.SymbolLink).DependentSymbol.DependentExpressions
                If Not lbDependents.Items.Contains(dx0) Then
                    lbDependents.Items.Add(dx0)

                    ' The link itself is listed but not followed again.
                    If dx0 IsNot us Then
                        FindDependentsRecursive(dx0)
                    End If
                End If
            Next
        ElseIf GetType(MathExpression.DependencySymbolAsText).IsAssignableFrom(t) Then
            Dim sd As SymbolDefinition = DirectCast(dx, MathExpression.DependencySymbolAsText).Symbol

            For Each dx0 In sd.DependentExpressions
                If Not lbDependents.Items.Contains(dx0) Then
                    lbDependents.Items.Add(dx0)
                    FindDependentsRecursive(dx0)
                End If
            Next
        ElseIf GetType(SymbolDefinition).IsAssignableFrom(t) Then
            For Each dx0 In DirectCast(dx, SymbolDefinition).DependentExpressions
                If Not lbDependents.Items.Contains(dx0) Then
                    lbDependents.Items.Add(dx0)
                    FindDependentsRecursive(dx0)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Lists the symbols an expression uses, both invoked directly and named as text, and follows
    ''' each through its own assignment. lbDependencies doubles as the visited set. Other expression
    ''' types add nothing.
    ''' </summary>
    Private Sub FindDependencies(x As IExpression)
        Select Case x.ExpressionType
            Case ExpressionTypeEnum.MathExpression
                Dim me0 As MathExpression = x

                For Each sd In me0.SymbolsInvoked
                    If Not lbDependencies.Items.Contains(sd) Then
                        lbDependencies.Items.Add(sd)
                        FindDependencies(sd)
                    End If
                Next

                For Each d In me0.Dependencies
                    If d.DependencyType = DependencyTypeEnum.SymbolAsText Then
                        Dim sd As SymbolDefinition = DirectCast(d, MathExpression.DependencySymbolAsText).Symbol
                        If Not lbDependencies.Items.Contains(sd) Then
                            lbDependencies.Items.Add(sd)
                            FindDependencies(sd)
                        End If
                    End If
                Next
            Case ExpressionTypeEnum.Table
                Dim t As Table = x

                For Each x0 In t.SymbolsInvoked
                    If Not lbDependencies.Items.Contains(x0) Then
                        lbDependencies.Items.Add(x0)
                        FindDependencies(x0)
                    End If
                Next

        End Select
    End Sub

    ''' <summary>
    ''' Describes one symbol's dependencies. Assignment types without a followable expression add a
    ''' single descriptive entry. The rest recurse through FindDependenciesRecursive.
    ''' </summary>
    Private Sub FindDependencies(sd As SymbolDefinition)
        With sd

            Select Case .AssignmentType
                Case SymbolAssignmentTypeEnum.None
                    lbDependencies.Items.Add("(none)")

                Case SymbolAssignmentTypeEnum.ObjectProperty
                    Dim sdp As SymbolDefinitionObjectProperty = sd
                    lbDependencies.Items.Add(sdp.ObjRefSymbolDefinition)

                Case SymbolAssignmentTypeEnum.Constant,
                    SymbolAssignmentTypeEnum.IConstant,
                    SymbolAssignmentTypeEnum.ObjectReference
                    If sd.AssigningExpression Is Nothing Then
                        lbDependencies.Items.Add("Assignment type: " & sd.AssignmentType.ToString() & " (no assigning object)")
                    Else
                        lbDependencies.Items.Add(sd.AssigningExpression.ToString() & " (assignment type: " & sd.AssignmentType.ToString() & ")")
                    End If

                Case SymbolAssignmentTypeEnum.NotEvaluable
                    lbDependencies.Items.Add("Not Evaluable: " & sd.ValidationLog)

                Case Else
                    FindDependenciesRecursive(sd)

            End Select
        End With
    End Sub

    ''' <summary>
    ''' Follows the assigning expression's symbols transitively. Only math, functional and table
    ''' assignments are followed; any other symbol ends its branch after being listed.
    ''' </summary>
    Private Sub FindDependenciesRecursive(sd As SymbolDefinition)
        With sd

            Select Case .AssignmentType
                Case SymbolAssignmentTypeEnum.MathExpression,
                    SymbolAssignmentTypeEnum.FunctionalExpression
                    With DirectCast(sd.AssigningExpression, MathExpression)
                        For Each sd0 In .SymbolsInvoked
                            If Not lbDependencies.Items.Contains(sd0) Then
                                lbDependencies.Items.Add(sd0)
                                FindDependenciesRecursive(sd0)
                            End If
                        Next

                        For Each mee0 In .Dependencies
                            If mee0.DependencyType = DependencyTypeEnum.SymbolAsText Then
                                Dim sd0 As SymbolDefinition = DirectCast(mee0, MathExpression.DependencySymbolAsText).Symbol
                                If Not lbDependencies.Items.Contains(sd0) Then
                                    lbDependencies.Items.Add(sd0)
                                    FindDependenciesRecursive(sd0)
                                End If
                            End If
                        Next
                    End With

                Case SymbolAssignmentTypeEnum.Table
                    With DirectCast(sd.AssigningExpression, Table)
                        For Each sd0 In .SymbolsInvoked
                            If Not lbDependencies.Items.Contains(sd0) Then
                                lbDependencies.Items.Add(sd0)
                                FindDependenciesRecursive(sd0)
                            End If
                        Next
                    End With

            End Select
        End With
    End Sub

    ''' <summary>
    ''' Nothing selected in the list gives Nothing, which clears the symbol.
    ''' </summary>
    Private Sub lbSymbols_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbSymbols.SelectedIndexChanged
        SelectedSymbol = lbSymbols.SelectedItem
    End Sub

    ''' <summary>
    ''' Shared handler for the three detail lists; it navigates to whatever the chosen entry refers
    ''' to. Descriptive string entries match no branch and change nothing.
    ''' </summary>
    Private Sub lb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbDependencies.SelectedIndexChanged,
        lbAssigningExpressions.SelectedIndexChanged,
        lbDependents.SelectedIndexChanged

        With DirectCast(sender, ListBoxButtons)
            ' Lists report index -1 when cleared or rebuilt, and that is ignored.
            If .SelectedIndex < 0 Then Exit Sub
            Dim t As Type = .SelectedItem.GetType()

            If GetType(SymbolDefinition).IsAssignableFrom(t) Then
                SelectedSymbol = .SelectedItem
            ElseIf GetType(SymbolDefinition.SymbolLink).IsAssignableFrom(t) Then
                With DirectCast(.SelectedItem, SymbolDefinition.SymbolLink)
                    ' A link toggles between its two ends: from the dependent symbol it goes to
                    ' the global one, otherwise to the dependent.
                    If .DependentSymbol Is SelectedSymbol Then
                        SelectedSymbol = .SymbolGlobal
                    Else
                        SelectedSymbol = .DependentSymbol
                    End If
                End With
            ElseIf GetType(IExpression).IsAssignableFrom(t) Then
                SelectedExpression = .SelectedItem
            ElseIf GetType(ChartRenderer.SeriesAdapterTableColumns).IsAssignableFrom(t) Then
                With DirectCast(.SelectedItem, ChartRenderer.SeriesAdapterTableColumns)
                    ' A series adapter with no filter leads to its table symbol; one with a filter
                    ' leads to the filter expression.
                    If .FilterExpressionString = "" Then
                        SelectedSymbol = .TableSymbolDef
                    Else
                        SelectedExpression = .FilterExpression
                    End If
                End With
            End If
        End With
    End Sub

    Private Sub lbExpressions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbExpressions.SelectedIndexChanged
        SelectedExpression = lbExpressions.SelectedItem
    End Sub

    ''' <summary>
    ''' Clearing GlobalXS clears the selected system, which detaches the Evaluated handler before
    ''' the form closes.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        GlobalXS = Nothing

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Override point for derived forms, called after the expression selection changes unless
    ''' notifications are suppressed.
    ''' </summary>
    Protected Overridable Sub OnSelectedExpressionChanged(e As EventArgs)

    End Sub

    ''' <summary>
    ''' Override point for derived forms, called after the symbol selection changes.
    ''' </summary>
    Protected Overridable Sub OnSelectedSymbolChanged(e As EventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds the symbol and expression lists for the current mode and empties history, since
    ''' listed items change. It does nothing before GlobalXS is set.
    ''' </summary>
    Private Sub UpdateForSelectedXS()
        If lGlobalXS Is Nothing Then Exit Sub

        ClearStacks()
        lbExpressions.Items.Clear()
        lbSymbols.Items.Clear()

        If chkbAllXS.Checked Then
            UpdateForSelectedXSSingle(lGlobalXS)
            For Each ex In lGlobalXS.SatelliteSystems
                UpdateForSelectedXSSingle(ex)
            Next
        ElseIf SelectedExpressionSystem IsNot Nothing Then
            UpdateForSelectedXSSingle(SelectedExpressionSystem)
        End If
    End Sub

    ''' <summary>
    ''' Adds one system's items. Unassigned symbols are added only when the box is checked.
    ''' Expressions that assign a symbol are never added, since they are reached through that
    ''' symbol. Blank math expressions are hidden unless the box is checked. Tables are listed
    ''' whatever their input, and other expression types are not listed.
    ''' </summary>
    Private Sub UpdateForSelectedXSSingle(xs As ExpressionSystem)
        For Each sd In xs.SymbolDefinitions
            If sd.AssignmentType <> SymbolAssignmentTypeEnum.None OrElse
                chkbShowUnassignedSymbols.Checked Then
                lbSymbols.Items.Add(sd)
            End If
        Next

        For Each x In xs.Expressions
            Select Case x.ExpressionType
                Case ExpressionTypeEnum.MathExpression
                    With DirectCast(x, MathExpression)
                        If .InputString <> "" OrElse
                            chkbShowBlankExpressions.Checked Then
                            If .SymbolDefAssigned Is Nothing Then lbExpressions.Items.Add(x)
                        End If
                    End With
                Case ExpressionTypeEnum.Table
                    With DirectCast(x, Table)
                        If .SymbolDefAssigned Is Nothing Then lbExpressions.Items.Add(x)
                    End With
            End Select
        Next
    End Sub

End Class
End Namespace
