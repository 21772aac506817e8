' Runs an interactive polar array command. It gathers unlocked entities and asks for an array
' type, then either an angular spacing or a copy count. It then previews rotated copies around a
' picked base point as the cursor sweeps, and adds them to the current entity list on the next
' entered point. Control passes through a chain of sub-transactions (selector, keyword, angle,
' number), each of which suspends this command and resumes it in a matching *_TransactionEnded
' callback; cancel or failure in any of them ends the whole command. UpdateEntities rebuilds the
' copies on each validated tracking-point move, and EndTransaction clears the per-run state so the
' instance can run again.
Imports MainClassLibrary

Public Class tArrayPolar
    Inherits tTransactorConstrained
    Implements ItCommand

    ''' <summary>
    ''' The values are the keyword getter's return values; they decide whether quantity holds a
    ''' spacing angle or a copy count, and how UpdateEntities splits the cursor sweep.
    ''' </summary>
    Public Enum ArrayTypeEnum
        Spacing_Extents = 1
        MaxSpacing_Extents = 2
        MinSpacing_Extents = 3
        Quantity_Exents = 4
        Quantity_Spacing = 5
    End Enum


    ''' <summary>
    ''' Overwritten by the keyword answer on each run and not reset in EndTransaction.
    ''' </summary>
    Private arrayType As ArrayTypeEnum = ArrayTypeEnum.MaxSpacing_Extents
    ''' <summary>
    ''' Maps each selected original entity to its list of rotated copies; every list has cloneCount
    ''' items, and the lists are only committed in CommitCopiedEntities.
    ''' </summary>
    Private clones As New MainClassLibrary.Dictionary(Of eEntity, MainClassLibrary.List(Of eEntity))
    Private cloneCount As Integer
    Private lGetArrayType As tGetKeyWord
    Private lGetAngleSpacing As tGetAngle
    Private lGetOmitLast As tGetKeyWord
    Private lGetQuantity As tGetNumber
    Private lGetRefAngle As tGetAngle
    ''' <summary>
    ''' True when this command ran the selector itself, so EndTransaction knows those selections
    ''' belong to it and must be cleared.
    ''' </summary>
    Protected hasPostSelected As Boolean
    Private omitLast As Boolean
    ''' <summary>
    ''' Holds the copy count in the Quantity_* modes, but the angular spacing in the three
    ''' *Spacing_Extents modes.
    ''' </summary>
    Private quantity As Double
    Protected lSelectedGrips As ReadOnlyList(Of Grip)

#Region "Constructor"
    Public Sub New(cp As CadPanel)

        MyBase.New(cp, "Polar Array")

        Me.lMonitorSelected = True

        Me.lStatusMessage = "Polar array: "

        Me.lGetArrayType = New tGetKeyWord(cp)
        Me.lGetArrayType.ConsolePrompt = "Enter array type: "
        ' The two arrays are parallel: each display text returns the enum value at the same
        ' position.
        Call Me.lGetArrayType.SetKeyWords( _
            {"Exact angular spacing + extents", _
             "Max angular spacing + extents", _
             "Min angular spacing + extents", _
             "Quantity + angular extents", _
             "Quantity + angular spacing"}, _
            {ArrayTypeEnum.Spacing_Extents, _
             ArrayTypeEnum.MaxSpacing_Extents, _
             ArrayTypeEnum.MinSpacing_Extents, _
             ArrayTypeEnum.Quantity_Exents, _
             ArrayTypeEnum.Quantity_Spacing})

        Me.lGetAngleSpacing = New tGetAngle(cp)
        Me.lGetAngleSpacing.DefaultValue = 1R

        Me.lGetQuantity = New tGetNumber(cp)
        Me.lGetQuantity.DefaultValue = 1R
        ' Inclusive minimum of 1, so zero or negative counts are rejected before UpdateEntities
        ' ever divides by quantity.
        Me.lGetQuantity.ValidationRules.UseRange = UseRangeEnum.Minimum
        Me.lGetQuantity.ValidationRules.ExclusiveMin = False
        Me.lGetQuantity.ValidationRules.Minimum = 1R
        Me.lGetQuantity.ValidationRules.AllowBlank = False
        Me.lGetQuantity.ConsolePrompt = "Enter number of copies: "

        Me.lGetRefAngle = New tGetAngle(cp)

        Me.lGetOmitLast = New tGetKeyWord(cp)
        Me.lGetOmitLast.ConsolePrompt = "Omit last?"
        Call Me.lGetOmitLast.SetKeyWords( _
            {"Yes", "No"}, {True, False})


    End Sub
#End Region

#Region "Public Properties"

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Default Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' The reference-angle key is only claimed once a base point exists, i.e. while copies
            ' are being previewed.
            If Me.HasBasePoint AndAlso cmd = "R" Then Return True

            Return False

        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(ByVal value As Boolean)
            Me.lEnabled = value
            ' Raised on every assignment, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ArrayPolar
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Copy entities using a polar array."
        End Get
    End Property

#Region "TransactorBaseMembers"

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' Locked entities are dropped from any preselection before deciding whether a selection
        ' already exists.
        Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf CadPanel.FilterEntityUnlocked, False)

        ' With nothing usable preselected, this command pauses and hands input to the panel
        ' selector, continuing in Selector_TransactionEnded.
        If Me.CadPanel.SelectedEntityCount = 0 Then
            Me.hasPostSelected = True
            Me.Suspend()
            With Me.CadPanel.Selector
                .EntityFilter = AddressOf CadPanel.FilterEntityUnlocked
                Call .BeginTransaction( _
                    New TransactionArgs(Me, AddressOf Me.Selector_TransactionEnded, Nothing))
            End With
        Else
            Me.hasPostSelected = False
            ' Passing Nothing tells Selector_TransactionEnded that no Resume is needed, since this
            ' command was never suspended.
            Call Me.Selector_TransactionEnded(Nothing)
        End If

    End Sub

    Protected Friend Overrides Sub DrawTemp(g As System.Drawing.Graphics)

        MyBase.DrawTemp(g)

        If Me.HasBasePoint Then

            Dim args As New DrawArgs(Me.CadPanel.CurrentEntityList, _
                                     g, _
                                     Me.CadPanel, _
                                     Me.CadPanel, _
                                     DrawContextEnum.Normal, _
                                     Me.CadPanel.DisplayAlternateColors, _
                                     Me.CadPanel.BackColor)

            Dim clone As MainClassLibrary.List(Of eEntity)
            For Each clone In Me.clones.Values
                Call eEntity.Draw(clone, args)
            Next

        End If

    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

        If Me.HasTrackingPoint Then
            RemoveHandler Me.TrackingPoint.Validated, _
                AddressOf Me.TrackingPoint_Validated
        End If

        ' Everything from here on is per-run state; leaving any of it set would leak into the next
        ' run of the command.
        Me.ReferenceAngle = 0R

        If Me.hasPostSelected Then
            ' Only entities picked during this command are deselected; a user's preselection stays
            ' selected.
            Me.CadPanel.DeselectEntities(False)
        End If

        Me.hasPostSelected = False
        Me.omitLast = False
        Me.clones.Clear()
        Me.cloneCount = 0

        Me.lStatusMessage = "Polar array: "

        Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
        ' Restores the narrower ±π angle hint that the placement stage replaced with ±2π.
        Me.CadPanel.CursorCP.AngleCalculationHint = CadPanelCursor.AngleCalculationHintEnum.PlusOrMinusPi

        Me.SetConsolePrompt("")

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Protected Sub Selector_TransactionEnded(e As TransactionArgs)

        ' Resume only when returning from the selector transaction, matching the Suspend in
        ' BeginTransaction.
        If e IsNot Nothing Then Me.Resume(True, False)

        If Me.CadPanel.SelectedEntityCount = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            For Each ent As eEntity In Me.CadPanel.SelectedEntities
                ' Each original starts with an empty copy list; UpdateEntities fills them once
                ' cursor tracking begins.
                Me.clones.Add(ent, New MainClassLibrary.List(Of eEntity))
            Next
            Call Me.SetCursor()
            Call Me.GetArrayType()
        End If

    End Sub

#End Region

#End Region

#Region "Private Methods"
    Private Sub GetArrayType()

        Me.Suspend()
        Call Me.lGetArrayType.BeginTransaction( _
            New TransactionArgs(Me, AddressOf Me.GetArrayType_TransactionEnded, Nothing))

    End Sub

    Private Sub GetAngleSpacing_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' The spacing angle is stored in quantity; UpdateEntities reads it as the spacing
                ' for the three extents modes.
                Me.quantity = Me.lGetAngleSpacing.ReturnValue
                Me.ResetStatus()
                Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
                ' Switching the cursor to angle interpretation makes its ReturnAngle the sweep
                ' that UpdateEntities divides.
                Me.CadPanel.CursorCP.AngleCalculationHint = CadPanelCursor.AngleCalculationHintEnum.PlusOrMinus2Pi
                Me.SetConsolePrompt("Base point: ")

        End Select

    End Sub

    Private Sub GetArrayType_TransactionEnded(e As TransactionArgs)

        Dim keyWordGetter As tGetKeyWord = e.Transactor
        Me.Resume(False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' The keyword getter's ReturnValue is the enum value paired with the chosen text
                ' in the constructor.
                Me.arrayType = keyWordGetter.ReturnValue
                Me.SetDefaultStatusMessage()
                Me.GetQuantity()

        End Select

    End Sub

    Private Sub GetOmitLast_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' Yes maps to True, so the last copy is dropped in Quantity_Exents.
                Me.omitLast = Me.lGetOmitLast.ReturnValue
                Me.ResetStatus()
                Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
                Me.CadPanel.CursorCP.AngleCalculationHint = CadPanelCursor.AngleCalculationHintEnum.PlusOrMinus2Pi
                Me.SetConsolePrompt("Base point: ")

        End Select

    End Sub

    Private Sub GetQuantity()
        Me.Suspend()

        Dim str As String = ""

        Select Case arrayType

            Case ArrayTypeEnum.Spacing_Extents, ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents
                Select Case arrayType
                    Case ArrayTypeEnum.MaxSpacing_Extents
                        str = "Enter maximum angular spacing or "
                    Case ArrayTypeEnum.MinSpacing_Extents
                        str = "Enter minimum angular spacing or "
                    Case ArrayTypeEnum.Spacing_Extents
                        str = "Enter exact angular spacing or "
                End Select
                ' Both prompts let the user type the spacing or pick it as the angle between
                ' points.
                Me.lGetAngleSpacing.FirstPrompt = str & "enter first point: "
                Me.lGetAngleSpacing.NextPrompt = str & "enter next point: "
                Call Me.lGetAngleSpacing.BeginTransaction( _
                    New TransactionArgs(Me, AddressOf Me.GetAngleSpacing_TransactionEnded, Nothing))

            Case ArrayTypeEnum.Quantity_Exents, ArrayTypeEnum.Quantity_Spacing
                Call Me.lGetQuantity.BeginTransaction( _
                    New TransactionArgs(Me, AddressOf Me.GetQuantity_TransactionEnded, Nothing))

        End Select

    End Sub

    Private Sub GetQuantity_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)

            Case TransactorResultEnum.Successful
                Me.quantity = Me.lGetQuantity.ReturnValue
                ' Remembers the entered count as the default for the next run.
                Me.lGetQuantity.DefaultValue = Me.quantity

                ' Only the quantity + extents mode asks whether to omit the last copy; the other
                ' quantity mode goes straight to the base point.
                If Me.arrayType = ArrayTypeEnum.Quantity_Exents Then
                    Me.Suspend()
                    Call Me.lGetOmitLast.BeginTransaction( _
                        New TransactionArgs(Me, AddressOf Me.GetOmitLast_TransactionEnded, Nothing))
                Else
                    Me.ResetStatus()
                    Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
                    Me.CadPanel.CursorCP.AngleCalculationHint = CadPanelCursor.AngleCalculationHintEnum.PlusOrMinus2Pi
                    Me.SetConsolePrompt("Base point: ")

                End If
        End Select

    End Sub

    Private Sub GetRefAngle_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        If e.Result = TransactorResultEnum.Successful Then
            ' A canceled or failed reference-angle entry keeps the previous ReferenceAngle, while
            ' the cursor state below is restored either way.
            Me.ReferenceAngle = Me.lGetRefAngle.ReturnValue
        End If

        ' Copies the current constrained cursor location into the tracking point so placement
        ' continues from where the cursor is.
        Vector2d.Assign(Me.CadPanel.CursorCP.ConstrainedLocation, Me.TrackingPoint)
        Me.CadPanel.Refresh()
        Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
        Me.CadPanel.CursorCP.AngleCalculationHint = CadPanelCursor.AngleCalculationHintEnum.PlusOrMinus2Pi
        Me.CadPanel.ConsolePrompt = Me.ConsolePrompt

    End Sub

    Private Sub SetDefaultStatusMessage()
        Dim str As String = _
            "Polar array given "

        Select Case arrayType
            Case ArrayTypeEnum.Spacing_Extents
                str &= "exact angular spacing + extents: "
            Case ArrayTypeEnum.MaxSpacing_Extents
                str &= "maximum angular spacing + extents: "
            Case ArrayTypeEnum.MinSpacing_Extents
                str &= "minimum angular spacing + extents: "
            Case ArrayTypeEnum.Quantity_Exents
                str &= "quantity + angular extents: "
            Case ArrayTypeEnum.Quantity_Spacing
                str &= "quantity + angular spacing: "
        End Select

        Me.lStatusMessage = str

    End Sub

    Protected Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
        Me.UpdateEntities()
    End Sub

    Private lCommands() As String = {"ArrayPolar", "arp"}
    Private lEnabled As Boolean = True
    Protected Sub CommitCopiedEntities()

        ' Tracking stops first so no further cursor moves rebuild the copies while they are being
        ' added.
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        Me.TrackingPoint = Nothing

        Dim newEnts As New MainClassLibrary.List(Of eEntity)
        Dim clone As MainClassLibrary.List(Of eEntity)
        For Each clone In Me.clones.Values
            newEnts.AddRange(clone)
        Next

        ' All copies of all originals are added in a single Open/AddRange/Close bracket on the
        ' entity list.
        Call Me.CadPanel.CurrentEntityList.Open()
        Call Me.CadPanel.CurrentEntityList.AddRange(newEnts)
        Call Me.CadPanel.CurrentEntityList.Close()

    End Sub
#End Region

#Region "Protected Methods"

    Protected Friend Overrides Sub HandleEnteredData()

        ' The second entered point finishes the command, and the copies as last previewed are
        ' committed.
        If Me.HasBasePoint Then
            Me.Suspend()
            Call Me.CommitCopiedEntities()
            Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
            Me.TrackingPoint = Me.CadPanel.CursorCP.ReturnLocation
            ' The base point is a separate clone, so later changes to the tracking point leave the
            ' rotation centre fixed.
            Me.BasePoint = Me.TrackingPoint.Clone
            ' From now on each validated cursor move calls UpdateEntities to rebuild the preview.
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

            Me.SetConsolePrompt("Next point: ")
        End If

    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)

        Select Case cmd
            Case "R"
                Me.Suspend()
                ' The prompt offers the current reference angle as its default.
                Me.lGetRefAngle.DefaultValue = Me.ReferenceAngle
                Call Me.lGetRefAngle.BeginTransaction( _
                    New TransactionArgs(Me, AddressOf Me.GetRefAngle_TransactionEnded, Nothing))
        End Select

    End Sub

    Protected Sub UpdateEntities()

        ' The cursor's angle, measured in angle interpretation mode, is the sweep from which the
        ' step and count are derived.
        Dim angle As Double = Me.CadPanel.CursorCP.ReturnAngle

        ' A zero sweep would make the spacing modes divide by a zero count, and a zero spacing by
        ' zero. Leaving early keeps the previous preview unchanged.
        If angle = 0R OrElse quantity = 0R Then Exit Sub

        Dim addAngle As Double
        Dim ent As eEntity
        Dim entClass As eEntity.cEntity
        Dim offEnt As eEntity
        Dim clone As MainClassLibrary.List(Of eEntity)
        Dim j As Integer
        Dim reqCount As Integer
        Select Case arrayType
            Case ArrayTypeEnum.MaxSpacing_Extents, _
                ArrayTypeEnum.MinSpacing_Extents
                If arrayType = ArrayTypeEnum.MaxSpacing_Extents Then
                    ' Rounds the count up so no step exceeds the spacing: a 100 sweep with 30
                    ' spacing gives 4 copies, 25 apart.
                    reqCount = Math.Sign(angle / quantity) * Math.Ceiling(Math.Abs(angle / quantity))
                Else
                    ' Rounds the count down so no step is below the spacing: 100 over 30 gives 3
                    ' copies, about 33.3 apart; a sweep under one spacing gives 0 copies.
                    reqCount = Math.Truncate(angle / quantity)
                End If
                angle /= reqCount
            Case ArrayTypeEnum.Quantity_Exents
                ' The sweep is shared evenly: 360 with 6 copies gives copies at 60 to 360, and
                ' omitting the last leaves 5 at 60 to 300.
                angle /= quantity
                reqCount = quantity
                If Me.omitLast Then
                    reqCount -= 1
                End If
            Case ArrayTypeEnum.Quantity_Spacing
                ' The cursor sweep is itself the step here, and the count is fixed.
                reqCount = quantity
            Case ArrayTypeEnum.Spacing_Extents
                ' Fixed step, count rounded down: 100 over 30 gives 3 copies at 30, 60 and 90.
                reqCount = Math.Truncate(angle / quantity)
                angle = quantity
        End Select

        ' A sweep against the positive direction gives a negative count in the spacing modes.
        ' Moving its sign onto the angle keeps the copies on the cursor's side and leaves a
        ' positive count. Example: -90 / 30 gives a count of -3, so the angle becomes -30 with 3 copies.
        angle *= Math.Sign(reqCount)
        reqCount = Math.Abs(reqCount)

        'Remove clones if too many
        If Me.cloneCount > reqCount Then
            ' Removing from the front is harmless because every remaining copy is repositioned
            ' below.
            For Each clone In Me.clones.Values
                Call clone.RemoveRange(0, Me.cloneCount - reqCount)
            Next
            'Add clones if too few
        ElseIf Me.cloneCount < reqCount Then

            For Each ent In Me.clones.Keys
                clone = Me.clones.Item(ent)
                ' New copies are plain clones of the original; their rotation is set in the loop
                ' below.
                For j = 1 To reqCount - Me.cloneCount
                    Call clone.Add(ent.Clone, False)
                Next
            Next
        End If

        ' Every list now has reqCount items, keeping cloneCount equal to the length of each list.
        Me.cloneCount = reqCount

        For Each ent In Me.clones.Keys
            clone = Me.clones.Item(ent)
            entClass = ent.EntityClass
            ' The angle accumulates, so the copy at index j is rotated by (j + 1) steps about the
            ' base point, given the original and the copy.
            addAngle = angle
            For j = 0 To Me.cloneCount - 1
                offEnt = clone(j)
                Call offEnt.Open()
                Call entClass.Rotate(ent, offEnt, Me.BasePoint, addAngle)
                Call offEnt.Close()
                addAngle += angle
            Next
        Next

    End Sub
#End Region

End Class
