' Implements an interactive hatch command that fills closed areas the user clicks.
' BeginTransaction checks the current layer, suspends this transactor and runs a keyword
' sub-transaction to choose a pattern. Its completion handler then turns on point picking. Each
' left click gathers boundary entities inside the layout's view limit and asks HatchBoundaryFinder
' for the enclosing area and its holes. On success it builds an eHatch that is kept in a pending
' list and drawn as temporary graphics. Enter with an empty response commits every pending hatch
' at once, "U" drops one, and Escape cancels unless a search is running.
Imports System.Drawing

Imports MainClassLibrary

Public Class tHatchByPoint
    Inherits tTransactorFree
    Implements ItCommand
    Implements ItCreator

    ''' <summary>
    ''' Boundary entities found on each pick are appended here. They accumulate across picks without
    ''' removing duplicates, and at commit they are the entities the new hatches are sent behind.
    ''' EndTransaction clears the list.
    ''' </summary>
    Private bdyEnts As New List(Of eEntity)
    Private getHatchPtrn As tGetKeyWord
    Private hatchPattern As HatchPatternEnum
    ''' <summary>
    ''' Holds the boundary finder while a search runs, so a flush of all transactors can cancel it.
    ''' It is reset to Nothing after every pick.
    ''' </summary>
    Private hbf As HatchBoundaryFinder = Nothing
    ''' <summary>
    ''' Left-click handling is ignored until a pattern has been chosen, and again once the
    ''' transaction ends.
    ''' </summary>
    Private isPickingPoints As Boolean
    ''' <summary>
    ''' True only while a pick is being processed. Escape uses it to avoid ending the transaction in
    ''' the middle of a search.
    ''' </summary>
    Private isWorking As Boolean
    ''' <summary>
    ''' Hatches created but not yet added to the entity list. Only DrawTemp shows them until Enter
    ''' commits them.
    ''' </summary>
    Private newHatches As New List(Of eEntity)

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "HatchPoint")
        Me.lCommands = {"HatchByPoint", "h"}
        Me.lStatusMessage = "Create hatch: "
        Me.lConsolePrompt = "Pick point in area to fill with hatch: "

        ' Sub-transactor that lets the user either pick a named pattern keyword or select exactly
        ' one entity that passes the hatch-source filter. Its result is read in
        ' GetHatchPtrn_TransactionEnded.
        Me.getHatchPtrn = New tGetKeyWord(cp)
        Me.getHatchPtrn.ConsolePrompt = "Select hatch pattern or pick entity with hatch pattern: "
        Me.getHatchPtrn.ProcessSelection = True
        Me.getHatchPtrn.SelectSingle = True
        Me.getHatchPtrn.SelectionFilter = AddressOf tHatchPattern.FilterHatchSource
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' A locked layer ends the command at once. An off or frozen layer is offered for unlocking
        ' and making current, and the command continues either way.
        If Me.CadPanel.CurrentLayer.IsLocked = True Then
            Me.EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        ElseIf Me.CadPanel.CurrentLayer.IsOff = True OrElse Me.CadPanel.CurrentLayer.IsFrozen = True Then
            Layer.ShowUnlockMakeCurrent(Me.CadPanel.CurrentLayer, True, False, False)
        End If

        Me.isPickingPoints = False

        ' This transactor stays suspended while the pattern prompt runs.
        ' GetHatchPtrn_TransactionEnded resumes it.
        Me.Suspend()
        Me.getHatchPtrn.SetKeyWords(tGetKeyWord.GetHatchKeyWordArgs(Me.CadPanel))
        Me.getHatchPtrn.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetHatchPtrn_TransactionEnded, Nothing))
    End Sub

    Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                'Console entry completed.
                If e.Response = "" Then
                    'Transaction is completed.
                    If Me.newHatches.Count > 0 Then
                        Dim el As EntityList = Me.CadPanel.CurrentEntityList
                        el.Open()
                        el.AddRange(Me.newHatches)
                        el.Close()
                        EntityList.SendBehind(el, Me.newHatches, Me.bdyEnts)

                        Me.lStatusMessage = "Create hatch: "
                        Me.EndTransaction(TransactorResultEnum.Successful, "(" & Me.newHatches.Count.ToString & ") created.")
                    Else
                        Me.EndTransaction(TransactorResultEnum.Failed, "no hatches created.")
                    End If
                ElseIf e.Response.ToUpper = "U" Then
                    If Me.newHatches.Count > 0 Then
                        Me.newHatches.Pop()
                        Me.lStatusMessage = "Create hatch: (" & Me.newHatches.Count.ToString & ") created so far."
                        Me.ResetStatus()
                        Me.CadPanel.Refresh()
                        Me.SetConsolePrompt()
                    End If
                End If
            Case ConsoleControlEnum.Escape
                Me.lStatusMessage = "Create hatch: "
                ' While a boundary search is running, Escape only resets the status text and does
                ' not end the transaction.
                If Me.isWorking = False Then
                    Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                    Exit Sub
                End If
            Case Else
                MyBase.CadPanelConsole_CommandIssued(sender, e)
        End Select
    End Sub

    Protected Overrides Sub CadPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me.isPickingPoints = False Then
            Exit Sub
        End If

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim viewLimit As BoxAligned = Me.CadPanel.CurrentLayout.ViewLimit
            'Determine boundary entities that are inside viewlimit that might cross into an enclosed area in which an icoincident point has been picked.
            Dim bdyEntsInViewLimit As New List(Of eEntity)
            With Me.CadPanel
                ' Collects candidate boundary entities from the current entity list that lie in
                ' the view limit and pass the boundary filter, into bdyEntsInViewLimit.
                .GetSelectionPreview(.CurrentEntityList, viewLimit, True, False, AddressOf TormeVex.CadPanel.FilterBoundaryEntities, bdyEntsInViewLimit, False)
            End With
            'Build viable boundaries.
            Dim sCxt As SelectionContext = SelectionContext.GetNewWindowSelectionContext(viewLimit, True)
            Dim bdys As New List(Of BoundarySegment)
            For Each bdyEnt As eEntity In bdyEntsInViewLimit
                ' Relies on the boundary filter passing only entities whose class implements
                ' IcBoundary; any other class would make DirectCast throw here.
                bdys.AddRange(DirectCast(bdyEnt.EntityClass, IcBoundary).GetAllBoundaries(bdyEnt, sCxt))
            Next
            Me.bdyEnts.AddRange(bdyEntsInViewLimit)
            ' An empty boundary list only updates the status; the finder below is still called.
            If bdys.Count = 0 Then
                Me.lStatusMessage = "Create hatch: No boundaries found. (" & Me.newHatches.Count.ToString & ") created so far."
                Me.ResetStatus()
            End If

            'Use Hatch boundary finder to find boundaries.
            Dim filledArea As IeShape = Nothing
            Dim holeAreas() As IeShape = Nothing
            Dim errMsg As String = ""
            Dim tooClose As Boolean
            Me.isWorking = True
            Me.AppendStatusMessage(" Working; press Escape key to cancel or 'S' key to toggle showing work...")
            ' Searches for the area around the cursor's world location, given the collected
            ' boundary segments. On success filledArea holds the outer shape and holeAreas the
            ' holes, which may be Nothing. On failure errMsg explains why and tooClose flags a
            ' rejected point.
            If HatchBoundaryFinder.FindHatchBoundary(Me.CadPanel.CurrentEntityList, viewLimit, Me.CadPanel.CursorCP.LocationWCS, bdys, filledArea, holeAreas, errMsg, tooClose, Me.hbf) = True Then
                'create hatch
                Dim newHatch As New eHatch(Me.CadPanel.CurrentEntityList)
                newHatch.Open()
                ' One fill shape per hatch. Holes are added only when the finder returned any.
                newHatch.AddFillRange(New IeShape() {filledArea})
                If holeAreas IsNot Nothing Then
                    newHatch.AddHoleRange(holeAreas)
                End If
                newHatch.HatchPattern = Me.hatchPattern
                ' Close validates the hatch. Only a hatch that closes is kept; otherwise the close
                ' message is shown with the running count.
                If newHatch.Close(errMsg) = True Then
                    Me.newHatches.Add(newHatch, False)
                    Me.CadPanel.Refresh()
                    Me.lStatusMessage = "Create hatch: (" & Me.newHatches.Count.ToString & ") created so far."
                    Me.ResetStatus()
                Else
                    Me.lStatusMessage = "Create hatch: " & errMsg & " (" & Me.newHatches.Count.ToString & ") created so far."
                    Me.ResetStatus()
                End If
            Else
                Me.lStatusMessage = "Create hatch: " & errMsg & " (" & Me.newHatches.Count.ToString & ") created so far."
                Me.ResetStatus()
                If tooClose = True Then
                    Me.AppendStatusMessage(" last point canceled.")
                End If
            End If
            ' The finder is released after every pick, successful or not, so a later flush has
            ' nothing to cancel.
            Me.hbf = Nothing
            Me.isWorking = False
        End If
    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        Dim da As New DrawArgs(Me.CadPanel.CurrentEntityList, g, Me.CadPanel, Me.CadPanel, DrawContextEnum.Normal, Me.CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor)
        ' Pending hatches are drawn before the base class's temporary graphics.
        For Each newHatch As eHatch In Me.newHatches
            eEntity.Draw(newHatch, da)
        Next
        MyBase.DrawTemp(g)
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' Point picking is stopped and pending state is discarded before the base class ends. For
        ' a successful commit the hatches were already added to the entity list.
        Me.isPickingPoints = False
        Me.newHatches.Clear()
        Me.bdyEnts.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Overrides Sub CadPanel_FlushAllTransactors(ByVal sender As Object, ByVal e As EventArgs)
        ' Cancels an in-progress boundary search when all transactors are flushed, before base
        ' handling.
        If Me.hbf IsNot Nothing Then
            Me.hbf.Cancel()
        End If
        MyBase.CadPanel_FlushAllTransactors(sender, e)
    End Sub

    Private Sub GetHatchPtrn_TransactionEnded(ByVal a As TransactionArgs)
        ' Resumes this transactor before acting on the pattern result, whatever that result is.
        Me.Resume(False, False)
        Select Case a.Result
            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; no pattern selected.")
            Case TransactorResultEnum.Successful
                Select Case Me.getHatchPtrn.ReturnValue.GetType
                    Case GetType(HatchPatternEnum)
                        'user selected pattern from list.
                        Me.hatchPattern = CType(Me.getHatchPtrn.ReturnValue, HatchPatternEnum)
                    ' A selection returns a list of entities. Its first item must implement
                    ' IeHatch, and its pattern is copied.
                    Case GetType(MainClassLibrary.List(Of eEntity))
                        'user selected entity with hatch pattern
                        Dim ents As List(Of eEntity) = CType(Me.getHatchPtrn.ReturnValue, List(Of eEntity))
                        Me.hatchPattern = DirectCast(ents.Item(0), IeHatch).HatchPattern
                    Case Else
                        'unexpected return value; end transaction
                        Me.EndTransaction(TransactorResultEnum.Failed, "no hatch pattern selected.")
                        Exit Sub
                End Select
                ' Picking is enabled only after a pattern has been set from either kind of result.
                Me.isPickingPoints = True
                Me.SetConsolePrompt("Pick point in area to fill with hatch: ")
                Me.lStatusMessage = "Create hatch: (" & Me.newHatches.Count.ToString & ") created so far."
                Me.ResetStatus()
        End Select
    End Sub
#Region "ItCommand"
    Protected lCommands() As String
    Private lEnabled As Boolean = True
#End Region

#Region "ItCreator"
    ''' <summary>
    ''' Reports eHatch as the only entity class this command creates.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() { _
                Me.CadPanel.GetEntityClass(GetType(eHatch.cHatch)) _
                }
        End Get
    End Property


    ''' <summary>
    ''' Returns an Integer indicating category of the item in ribbon: 1=File, 2=Edit, 3=View, 4=Tool, 5=Draw, 6=Modify
    ''' </summary>
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    ''' <summary>
    ''' Returns the array itself rather than a copy, so callers share the instance's command names.
    ''' </summary>
    Public Overridable ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(value As Boolean)
            Me.lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public Overridable ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Resources.Icon_HatchPoint
        End Get
    End Property

    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Create hatch by picking point in area to fill."
        End Get
    End Property
#End Region
End Class
