' Interactive command that joins the corner between two picked entities with a fillet or a
' chamfer. Each mouse move rebuilds the list of candidate entities under the cursor, and Tab
' cycles through that list. Each click either records the first entity and its pick point or joins
' it with the second. Typing R or C suspends the command and runs a nested distance or keyword
' prompt, whose callback stores the new radius or corner type and refreshes the status and
' preview. The joined result replaces the inputs in the current entity list, and EndTransaction
' clears the first pick so the next run starts over.
Imports MainClassLibrary

Public Class tCornerJoin

    Inherits tTransactorFree
    Implements ItCommand

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    Private cornerType As eEntity.CornerJoinerClass.CornerTypeEnum = eEntity.CornerJoinerClass.CornerTypeEnum.Fillet
    ''' <summary>
    ''' Nothing means the next click picks the first entity; SetPrompt and CadPanel_MouseDown both
    ''' branch on this.
    ''' </summary>
    Private firstEntity As eEntity
    ''' <summary>
    ''' World location of the cursor at the first click, handed to the joiner together with the
    ''' cursor location of the second click.
    ''' </summary>
    Private firstPoint As Vector2d
    ''' <summary>
    ''' Candidates near the cursor that pass FilterEntities, rebuilt on every mouse move;
    ''' selectionIndex picks the one that is highlighted and used on a click.
    ''' </summary>
    Private selectionPreview As New List(Of eEntity)

    Private getCornerType As tGetKeyWord
    Private getRadius As tGetDistance
    ''' <summary>
    ''' Starts at zero and is not reset by EndTransaction, so a radius entered with R carries into
    ''' later runs of the same instance.
    ''' </summary>
    Private radius As Double

    ''' <summary>
    ''' Reset to 0 whenever the preview is rebuilt and advanced by Tab, so it stays within
    ''' selectionPreview's bounds.
    ''' </summary>
    Private selectionIndex As Integer

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "CornerJoin")

        StatusMessage = "Corner-join entities: "
        ' Nested prompts are created once here and reused each time R or C is typed.
        getRadius = New tGetDistance(cp)

        getCornerType = New tGetKeyWord(cp)
        ' Each keyword pairs by position with an enum value; GetCornerType_TransactionEnded casts
        ' ReturnValue back to the enum.
        getCornerType.SetKeyWords({"Fillet", "Chamfer"}, _
                                  {eEntity.CornerJoinerClass.CornerTypeEnum.Fillet, _
                                   eEntity.CornerJoinerClass.CornerTypeEnum.Chamfer})

    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' Clears any prior selection, so that after the first click the selection holds only the
        ' picked entity.
        CadPanel.DeselectEntities(False)

        ResetStatus()
        ' Status is rebuilt first so it shows the current corner type and radius before the prompt
        ' appears.
        SetPrompt()

        'initial editor refresh
        CadPanel_MouseMove(Nothing, Nothing)

    End Sub

    Private Sub SetPrompt()

        If firstEntity Is Nothing Then
            SetConsolePrompt("Select first entity or enter R for radius or enter C for corner type: ")
        Else
            SetConsolePrompt("Select second entity or enter R for radius or enter C for corner type: ")
        End If

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, _
                                           ByVal returnMessage As String)

        StatusMessage = "Corner-join entities: "

        ' Pick state is reset only when a first entity was chosen, since that branch alone selects
        ' something and fills firstPoint.
        If firstEntity IsNot Nothing Then
            CadPanel.DeselectEntities(False)
            firstEntity = Nothing
            firstPoint = Nothing
            selectionPreview.Clear()
        End If

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    'this is the same as filtering for fillets
    Private Function FilterEntities(ByVal e As eEntity) As Boolean

        ' Accepts unlocked entities whose EntityClass implements IcFillet; this is the only filter
        ' that feeds selectionPreview.
        Return Not e.IsLocked AndAlso GetType(IcFillet).IsAssignableFrom(e.EntityClass.GetType)

    End Function

    ''' <summary>
    ''' Resume comes first so this command is active again before it ends or re-prompts. A canceled
    ''' or failed keyword prompt ends the whole corner-join, not just the prompt.
    ''' </summary>
    Private Sub GetCornerType_TransactionEnded(e As TransactionArgs)

        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' Becomes the corner type for later joins; the new value appears in the status
                ' text through ResetStatus.
                cornerType = CType(getCornerType.ReturnValue,  _
                                   eEntity.CornerJoinerClass.CornerTypeEnum)

                ResetStatus()
                SetPrompt()

                'initial editor refresh
                CadPanel_MouseMove(Nothing, Nothing)

        End Select

    End Sub

    Private Sub GetRadius_TransactionEnded(e As TransactionArgs)

        ' Same resume-then-branch pattern as the corner-type callback, so a canceled radius entry
        ' also ends the command.
        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' A value of zero here sends a later pair of eLine entities to the line-only join
                ' path in CadPanel_MouseDown.
                radius = getRadius.ReturnValue
                ResetStatus()
                SetPrompt()

                'initial editor refresh
                CadPanel_MouseMove(Nothing, Nothing)

        End Select

    End Sub

    ''' <summary>
    ''' Claims only the C and R keys, the same two that HandleCharCommandInternal acts on.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get

            Select Case cmd
                Case "C"c, "R"c
                    Return True
            End Select

            Return False

        End Get
    End Property

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)

        Select Case cmd

            Case "R"c

                ' The command suspends before starting the nested prompt; the matching Resume is
                ' in GetRadius_TransactionEnded.
                Suspend()

                ' The prompt mentions fillet, but the entered radius is also passed to chamfer
                ' joins.
                SetConsolePrompt("Enter fillet radius: ")
                getRadius.BeginTransaction(New TransactionArgs(Me, _
                                           New TransactorCallBack(AddressOf GetRadius_TransactionEnded), _
                                           Nothing))

            Case "C"c

                ' Same suspend and callback pattern as R, using the corner-type keyword prompt.
                Suspend()

                SetConsolePrompt("Enter corner type: ")
                getCornerType.BeginTransaction(New TransactionArgs(Me, _
                                               New TransactorCallBack(AddressOf GetCornerType_TransactionEnded), _
                                               Nothing))

        End Select

    End Sub

    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)

        Select Case e.Control

            ' Enter is absorbed here rather than passed to the base handler.
            Case ConsoleControlEnum.Enter
                'do nothing

            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case ConsoleControlEnum.Tab

                ' Wraps around the list: with 3 candidates the index goes 0, 1, 2, 0. The refresh
                ' makes DrawTemp highlight the new choice.
                If selectionPreview.Count > 0 Then

                    If selectionIndex + 1 = selectionPreview.Count Then
                        selectionIndex = 0
                    Else
                        selectionIndex += 1
                    End If

                    'refresh panel
                    CadPanel.Refresh()

                End If

            Case Else
                MyBase.HandleControlCommand(e)

        End Select

    End Sub

    Protected Overrides Sub CadPanel_MouseDown(ByVal sender As Object, _
                                               ByVal e As System.Windows.Forms.MouseEventArgs)

        ' A click with no candidate under the cursor does nothing and leaves the pick state
        ' unchanged.
        If selectionPreview.Count = 0 Then Return

        If firstEntity Is Nothing Then

            ' The cursor location, not the entity's geometry, is what the joiner receives as the
            ' first pick point.
            firstPoint = CadPanel.CursorCP.LocationWCS
            firstEntity = selectionPreview(selectionIndex)

            ' Selecting the first entity keeps it visibly marked while the user looks for the
            ' second one.
            CadPanel.SelectEntities({firstEntity}, False, SelectionContext.NullSelectionContext, False, Nothing)

            'prompt for second entity
            SetPrompt()

        Else 'corner join entities

            ' This can be the same object as firstEntity, which is why each Remove below is
            ' guarded.
            Dim secondEntity As eEntity = selectionPreview(selectionIndex)

            Dim msg As String
            Dim newEntJoined As eEntity = Nothing

            msg = ""

            'corner join using the fast corner joiner for polylines, polygons or part fillets
            If radius = 0.0 AndAlso _
               GetType(eLine).IsAssignableFrom(firstEntity.GetType) _
               AndAlso GetType(eLine).IsAssignableFrom(secondEntity.GetType) Then

                ' Zero radius with two eLine entities uses the line-only join, which returns no
                ' new entity, so this branch edits no entity list itself.
                If eEntity.CornerJoiner.CornerJoin(CType(firstEntity, eLine), firstPoint, _
                                                   CType(secondEntity, eLine), CadPanel.CursorCP.LocationWCS, _
                                                   CadPanel.CursorCP.PickZoneRadiusWCS, msg) Then

                    EndTransaction(TransactorResultEnum.Successful, "successful.")

                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " + msg)

                End If

            ElseIf eEntity.CornerJoiner.CornerJoin(firstEntity, firstPoint, _
                                                   secondEntity, CadPanel.CursorCP.LocationWCS, _
                                                   CadPanel.CursorCP.PickZoneRadiusWCS, radius, cornerType, _
                                                   newEntJoined, msg) Then

                ' The concrete types decide which input object, if any, can take on the joined
                ' result in place.
                Dim newEntType As Type = newEntJoined.GetType
                Dim firstEntType As Type = firstEntity.GetType
                Dim secondEntType As Type = secondEntity.GetType

                ' All list changes for the join happen inside one Open/Close pair.
                CadPanel.CurrentEntityList.Open()

                If newEntType Is firstEntType Then
                    ' The joined geometry is copied into the existing first entity, so that object
                    ' stays in the list and only the second one is removed.
                    eEntity.Assign(newEntJoined, firstEntity)
                    If secondEntity IsNot firstEntity Then
                        CadPanel.CurrentEntityList.Remove(secondEntity)
                    End If

                ElseIf newEntType Is secondEntType Then
                    ' Mirror of the case above: the second entity keeps the result and the first
                    ' one is removed, unless both are the same object.
                    eEntity.Assign(newEntJoined, secondEntity)
                    If secondEntity IsNot firstEntity Then
                        CadPanel.CurrentEntityList.Remove(firstEntity)
                    End If

                Else
                    ' No input shares the result's type, so the new entity is added and the inputs
                    ' are removed; a single shared input is removed only once.
                    CadPanel.CurrentEntityList.Add(newEntJoined)
                    CadPanel.CurrentEntityList.Remove(firstEntity)
                    If secondEntity IsNot firstEntity Then
                        CadPanel.CurrentEntityList.Remove(secondEntity)
                    End If

                End If

                CadPanel.CurrentEntityList.Close()

                EndTransaction(TransactorResultEnum.Successful, "successful.")

            Else
                EndTransaction(TransactorResultEnum.Failed, "failed. " & msg)

            End If

        End If

    End Sub

    Protected Overrides Sub CadPanel_MouseMove(ByVal sender As Object, _
                                               ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Resetting the index here keeps it valid for the newly built list, which can be shorter
        ' than the previous one.
        selectionIndex = 0
        selectionPreview.Clear()

        ' Candidates come from the current entity list within the pick-zone radius around the
        ' cursor, passed through FilterEntities.
        CadPanel.GetSelectionPreview(CadPanel.CurrentEntityList, CadPanel.CursorCP.LocationWCS, _
                                     CadPanel.CursorCP.PickZoneRadiusWCS, False, _
                                     AddressOf FilterEntities, selectionPreview, False)

        'refresh panel 
        CadPanel.Refresh()

    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)

        If selectionPreview.Count > 0 Then
            ' Only the candidate at selectionIndex is highlighted, which is the one a click would
            ' use.
            CadPanel.Highlight(selectionPreview(selectionIndex), DrawContextEnum.SelectedTemp)
        End If

        MyBase.DrawTemp(g)

    End Sub

    Protected Friend Overrides Sub ResetStatus()

        ' With a chamfer chosen, the text reads "Corner-join (chamfer) entities: (radius = …)",
        ' where the radius is formatted by the panel's length format.
        StatusMessage = "Corner-join (" & cornerType.ToString.ToLower & _
                        ") entities: (radius = " & CadPanel.LengthFormatTracking.GetFormattedString(radius) + ")"

        MyBase.ResetStatus()

    End Sub

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Interface ItCommand
    '*******************************

    Private lCommands() As String = {"CornerJoin", "cj", "f", "ch"}
    ''' <summary>
    ''' These strings name the command and its aliases for whatever code dispatches ItCommand
    ''' instances.
    ''' </summary>
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)

            ' The event is raised on every assignment, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)

        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_CornerJoin
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Corner-join entities."
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

End Class
