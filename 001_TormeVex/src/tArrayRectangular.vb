' Builds a rectangular grid of copies of the selected unlocked entities. A run is a chain of
' sub-transactions: a selection if nothing usable is preselected, then a keyword prompt for the
' array mode, then either two points giving a spacing vector or a "columns,rows" text entry. Each
' of these resumes this command through its own callback. Afterwards the shared quantity vector
' holds either spacings or counts. Each validated cursor move after the base point calls
' UpdateEntities, which resizes and repositions the clone lists for the preview. The second
' entered point commits the clones and ends the command, and EndTransaction clears all per-run
' state.
Imports MainClassLibrary

Public Class tArrayRectangular
    Inherits tTransactorConstrained
    Implements ItCommand

    ''' <summary>
    ''' The mode decides which input is fixed (spacing or count) and whether the rectangle from the
    ''' base point to the cursor sets the extents of the grid or its step.
    ''' </summary>
    Public Enum ArrayTypeEnum
        Spacing_Extents = 1
        MaxSpacing_Extents = 2
        MinSpacing_Extents = 3
        Quantity_Exents = 4
        Quantity_Spacing = 5
    End Enum

    ''' <summary>
    ''' This is only the starting value; the keyword prompt replaces it on every run before it is
    ''' read.
    ''' </summary>
    Private arrayType As ArrayTypeEnum = ArrayTypeEnum.MaxSpacing_Extents
    ''' <summary>
    ''' Maps each selected original to its clones, one per grid cell. Cell (0,0) is included and
    ''' sits on the original. Every list holds cloneCountTotal items.
    ''' </summary>
    Private clones As New Dictionary(Of eEntity, List(Of eEntity))
    ''' <summary>
    ''' Per-axis counts from the latest UpdateEntities, columns at index 0 and rows at index 1.
    ''' </summary>
    Private cloneCount(1) As Integer
    ''' <summary>
    ''' The grid size the clone lists were last sized to. UpdateEntities compares against it so it
    ''' only adds or removes the difference instead of rebuilding.
    ''' </summary>
    Private cloneCountTotal As Integer
    Private lGetArrayType As tGetKeyWord
    Private lGetVector As tGetVector
    Private lGetQuantity As tGetText
    ''' <summary>
    ''' True when this command ran the selector itself, so that EndTransaction clears that selection
    ''' again.
    ''' </summary>
    Protected hasPostSelected As Boolean
    ''' <summary>
    ''' X and Y hold spacings in the three spacing modes, and column and row counts in the two
    ''' quantity modes.
    ''' </summary>
    Private quantity As New Vector2d
    Protected lSelectedGrips As ReadOnlyList(Of Grip)

    Private lCommands() As String = {"ArrayRectangular", "arr"}
    Private lEnabled As Boolean = True

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Rectangular Array")
        lMonitorSelected = True
        MyBase.lStatusMessage = "Rectangular array: "

        lGetArrayType = New tGetKeyWord(cp)
        lGetArrayType.ConsolePrompt = "Enter array type: "
        With lGetArrayType
            Dim keywords() As String = {"Exact spacing + extents",
                                        "Max spacing + extents",
                                        "Min spacing + extents",
                                        "Quantity + extents",
                                        "Quantity + spacing"}
            ' Parallel to keywords: the getter returns the value at the same index as the chosen
            ' keyword.
            Dim keywordValues() As Object = {ArrayTypeEnum.Spacing_Extents,
                                             ArrayTypeEnum.MaxSpacing_Extents,
                                             ArrayTypeEnum.MinSpacing_Extents,
                                             ArrayTypeEnum.Quantity_Exents,
                                             ArrayTypeEnum.Quantity_Spacing}
            .SetKeyWords(keywords, keywordValues)
        End With

        lGetVector = New tGetVector(cp)
        lGetVector.DefaultValue = New Vector2d(1, 1)

        lGetQuantity = New tGetText(cp)
        ' Columns come first, then rows; GetQuantity_TransactionEnded parses the entry.
        lGetQuantity.DefaultValue = "2,2"
        lGetQuantity.ConsolePrompt = "Enter number of copies (columns, rows): "
    End Sub

    ''' <summary>
    ''' Locked entities are dropped from the preselection first. If none remain, the command
    ''' suspends and runs the shared selector. Otherwise it calls the same callback directly with
    ''' Nothing, so both paths share one continuation.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        MyBase.CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked), False)
        If MyBase.CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            Suspend()

            Dim t As tSelector = MyBase.CadPanel.Selector
            t.EntityFilter = New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked)
            t.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
        Else
            hasPostSelected = False
            Selector_TransactionEnded(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The first clone in each list has a zero offset and lies on its original, so it is removed
    ''' before the rest are added in one open/close of the entity list. The tracking handler is
    ''' detached first so that no later cursor update touches the committed clones.
    ''' </summary>
    Protected Sub CommitCopiedEntities()
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        TrackingPoint = Nothing

        Dim entityList As New List(Of eEntity)
        For Each entities As List(Of eEntity) In clones.Values
            If entities.Count > 0 Then entities.RemoveAt(0)
            entityList.AddRange(entities)
        Next
        MyBase.CadPanel.CurrentEntityList.Open()
        MyBase.CadPanel.CurrentEntityList.AddRange(entityList)
        MyBase.CadPanel.CurrentEntityList.Close()
    End Sub

    ''' <summary>
    ''' Previews appear only once a base point exists, because clones are positioned only from then
    ''' on.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        MyBase.DrawTemp(g)

        If HasBasePoint Then
            Dim args As New DrawArgs(MyBase.CadPanel.CurrentEntityList, g, MyBase.CadPanel, MyBase.CadPanel,
                                     DrawContextEnum.Normal, MyBase.CadPanel.DisplayAlternateColors, MyBase.CadPanel.BackColor)
            For Each entities As List(Of eEntity) In clones.Values
                eEntity.Draw(entities, args)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Detaches the cursor handler and zeroes the clones and counts so the next run starts from an
    ''' empty grid. A selection made by this command is cleared, while a preselection is left as it
    ''' was.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        If hasPostSelected Then MyBase.CadPanel.DeselectEntities(False)
        hasPostSelected = False
        clones.Clear()
        cloneCount(0) = 0
        cloneCount(1) = 0
        cloneCountTotal = 0

        MyBase.lStatusMessage = "Rectangular array: "
        SetConsolePrompt("")

        MyBase.EndTransaction(result, returnMessage)
    End Sub

    '******************************
    'getting array type
    '******************************
    Private Sub GetArrayType()
        ' Suspends this command while the keyword getter owns input; the callback resumes it.
        Suspend()

        lGetArrayType.BeginTransaction(New TransactionArgs(Me, AddressOf GetArrayType_TransactionEnded, Nothing))
    End Sub

    ''' <summary>
    ''' Any result other than success ends the command. Success stores the chosen mode and moves on
    ''' to the second input.
    ''' </summary>
    Private Sub GetArrayType_TransactionEnded(ByVal e As TransactionArgs)
        Dim t As tGetKeyWord = CType(e.Transactor, tGetKeyWord)
        [Resume](False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled : EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed : EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                arrayType = CType(t.ReturnValue, ArrayTypeEnum)

                SetDefaultStatusMessage()
                GetQuantity()
        End Select
    End Sub

    '************************************************************************
    'getting exact spacing, maximum spacing or minimum spacing + extents
    'getting quantity + extents
    Private Sub GetQuantity()
        ' Spacing modes ask for two points whose difference is the spacing vector. Quantity modes
        ' ask for "columns,rows" text. Both callbacks finish at the base point prompt.
        Suspend()

        Dim message As String = ""
        Select Case arrayType
            Case ArrayTypeEnum.Spacing_Extents, ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents
                Select Case arrayType
                    Case ArrayTypeEnum.MaxSpacing_Extents : message = "Enter maximum spacing; "
                    Case ArrayTypeEnum.MinSpacing_Extents : message = "Enter minimum spacing; "
                    Case ArrayTypeEnum.Spacing_Extents : message = "Enter exact spacing; "
                End Select

                lGetVector.FirstPrompt = message & "enter first point: "
                lGetVector.NextPrompt = message & "enter next point: "
                lGetVector.BeginTransaction(New TransactionArgs(Me, AddressOf GetVector_TransactionEnded, Nothing))
            Case ArrayTypeEnum.Quantity_Exents, ArrayTypeEnum.Quantity_Spacing
                lGetQuantity.BeginTransaction(New TransactionArgs(Me, AddressOf GetQuantity_TransactionEnded, Nothing))
        End Select
    End Sub

    Private Sub GetQuantity_TransactionEnded(ByVal e As TransactionArgs)
        [Resume](False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled : EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed : EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim quanStr As String = lGetQuantity.ReturnValue
                Dim quantityX, quantityY As Integer
                ' Example: "3, 4" splits into "3" and " 4", and Integer.TryParse accepts
                ' surrounding white space, giving columns=3 and rows=4. "3" alone or "3,4,5" fails
                ' on the part count.
                Dim quanStrs() As String = quanStr.Split(","c)
                If quanStrs.Length <> 2 Then
                    EndTransaction(TransactorResultEnum.Failed, "failed; entry for rows and columns not in valid format.")
                ElseIf Not Integer.TryParse(quanStrs(0), quantityX) OrElse Not Integer.TryParse(quanStrs(1), quantityY) Then
                    EndTransaction(TransactorResultEnum.Failed, "failed; entries for rows and columns not numeric.")
                ElseIf quantityX <= 0 OrElse quantityY <= 0 Then
                    EndTransaction(TransactorResultEnum.Failed, "failed; entries for rows and columns must be greater than zero.")
                Else
                    ' The counts are stored as doubles in the vector and turned back into integers
                    ' in UpdateEntities.
                    quantity.SetValues(quantityX, quantityY)

                    ResetStatus()
                    SetConsolePrompt("Base point: ")
                End If
        End Select
    End Sub

    Private Sub GetVector_TransactionEnded(ByVal e As TransactionArgs)
        [Resume](False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' The vector between the two picked points becomes the spacing and is copied into
                ' quantity.
                Vector2d.Assign(lGetVector.ReturnValue, quantity)
                ' The smallest accepted spacing is a hundredth of the annotation scale; for
                ' example, scale 50 gives 0.5. A smaller component on either axis ends the command
                ' as failed.
                Dim threshold As Double = MyBase.CadPanel.CurrentEntityList.AnnotationScale / 100
                If Math.Abs(quantity(0)) < threshold Then
                    EndTransaction(TransactorResultEnum.Failed, "failed; x-component of spacing is too small (< " & Math1.GetString(threshold) & ").")
                ElseIf Math.Abs(quantity(1)) < threshold Then
                    EndTransaction(TransactorResultEnum.Failed, "failed; y-component of spacing is too small (< " & Math1.GetString(threshold) & ").")
                Else
                    ' Signs are dropped here because the direction of the grid comes from where
                    ' the cursor lies relative to the base point, in UpdateEntities.
                    quantity(0) = Math.Abs(quantity(0))
                    quantity(1) = Math.Abs(quantity(1))

                    ResetStatus()
                    SetConsolePrompt("Base point: ")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The first entry fixes the base point and makes the cursor location the tracking point, whose
    ''' Validated event drives the preview. The second entry commits whatever grid the preview shows
    ''' and ends the command.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        If HasBasePoint Then
            Suspend()
            CommitCopiedEntities()
            EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
            TrackingPoint = MyBase.CadPanel.CursorCP.ReturnLocation
            ' Cloned so the base point keeps its value while the tracking point follows the
            ' cursor.
            BasePoint = TrackingPoint.Clone
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            SetConsolePrompt("Next point: ")
        End If
    End Sub

    ''' <summary>
    ''' Called with Nothing when entities were preselected, so Resume runs only after the selector
    ''' has actually suspended this command.
    ''' </summary>
    Protected Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        If e IsNot Nothing Then [Resume](True, False)

        If MyBase.CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            For Each e2 As eEntity In MyBase.CadPanel.SelectedEntities
                ' Each original starts with an empty list, which UpdateEntities fills.
                clones.Add(e2, New List(Of eEntity))
            Next

            SetCursor()
            GetArrayType()
        End If
    End Sub

    Private Sub SetDefaultStatusMessage()
        Dim statusMessage As String = "Rectangular array given "
        Select Case arrayType
            Case ArrayTypeEnum.Spacing_Extents : statusMessage &= "exact spacing + extents: "
            Case ArrayTypeEnum.MaxSpacing_Extents : statusMessage &= "maximum spacing + extents: "
            Case ArrayTypeEnum.MinSpacing_Extents : statusMessage &= "minimum spacing + extents: "
            Case ArrayTypeEnum.Quantity_Exents : statusMessage &= "quantity + extents: "
            Case ArrayTypeEnum.Quantity_Spacing : statusMessage &= "quantity + spacing: "
        End Select

        MyBase.lStatusMessage = statusMessage
    End Sub

    Protected Sub UpdateEntities()
        ' This is the extent from the base point to the cursor on each axis. An exact zero offset
        ' leaves the previous preview in place.
        Dim spacing As Vector2d = TrackingPoint - BasePoint
        If Vector2d.Magnitude(spacing) = 0 Then Exit Sub
        Dim dir As Vector2d = Vector2d.UnitVector(spacing)

        ' These local counts shadow the field; the field copy is written through Me at the end of
        ' each axis.
        Dim cloneCount(1) As Integer
        For i As Integer = 0 To 1
            Select Case arrayType
                Case ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents
                    If arrayType = ArrayTypeEnum.MaxSpacing_Extents Then
                        ' Max spacing rounds the count up so the step never exceeds the limit. For
                        ' example, extent 10 with max 3 gives 3.33, so count 4 and step 2.5.
                        cloneCount(i) = CInt(Math.Sign(spacing(i)) * Math.Ceiling(Math.Abs(spacing(i) / quantity(i))))
                    Else
                        ' Min spacing rounds the count down so the step is never below the limit.
                        ' For example, extent 10 with min 3 gives count 3 and step 3.33.
                        cloneCount(i) = CInt(Math.Truncate(spacing(i) / quantity(i)))
                    End If
                    spacing(i) /= cloneCount(i)
                Case ArrayTypeEnum.Quantity_Exents
                    ' Quantity + extents spreads the copies so the last one lands on the cursor.
                    ' For example, extent 10 with 3 copies gives step 5 and offsets 0, 5 and 10.
                    spacing(i) /= (quantity(i) - 1)
                    cloneCount(i) = CInt(quantity(i))
                ' Quantity + spacing uses the cursor offset itself as the step.
                Case ArrayTypeEnum.Quantity_Spacing
                    cloneCount(i) = CInt(quantity(i))
                Case ArrayTypeEnum.Spacing_Extents
                    ' Exact spacing fills the extent with whole steps from the base point. For
                    ' example, extent 10 with spacing 3 gives count 3 and offsets 0, 3 and 6.
                    cloneCount(i) = CInt(Math.Truncate(spacing(i) / quantity(i)))
                    spacing(i) = quantity(i)
            End Select
            ' In the spacing modes, a negative extent gives a negative count, and the step points
            ' away from the cursor. The count's sign turns it back.
            spacing(i) *= Math.Sign(cloneCount(i))
            ' Keeps at least one cell per axis, so the grid always contains the cell on the
            ' original.
            cloneCount(i) = Math.Max(1, Math.Abs(cloneCount(i)))

            Me.cloneCount(i) = cloneCount(i)
        Next
        ' Example: 4 columns by 3 rows gives 12 clones per original.
        Dim cloneCountTotal As Integer = cloneCount(0) * cloneCount(1)

        ' Lists change only by the difference, taking from the front when shrinking. Because all
        ' lists change together, each ends with cloneCountTotal items.
        If Me.cloneCountTotal > cloneCountTotal Then
            For Each entities As List(Of eEntity) In clones.Values
                entities.RemoveRange(0, Me.cloneCountTotal - cloneCountTotal)
            Next
        ElseIf Me.cloneCountTotal < cloneCountTotal Then
            For Each e As eEntity In clones.Keys
                Dim entities As List(Of eEntity) = clones(e)
                For i As Integer = 1 To cloneCountTotal - Me.cloneCountTotal
                    entities.Add(e.Clone, False)
                Next
            Next
        End If
        Me.cloneCountTotal = cloneCountTotal

        ' Every clone is re-placed on each update, column by column: index p = column * rows +
        ' row, with offset (column * step x, row * step y). For example, with 2 rows, p=3 is
        ' column 1, row 1.
        Dim translation As New Vector2d
        For Each e As eEntity In clones.Keys
            Dim entities As List(Of eEntity) = clones(e)
            Dim entityClass As eEntity.cEntity = e.EntityClass
            Dim p As Integer = 0
            translation(0) = 0
            For i As Integer = 0 To cloneCount(0) - 1
                translation(1) = 0
                For j As Integer = 0 To cloneCount(1) - 1
                    Dim e3 As eEntity = entities(p)
                    e3.Open()
                    ' The original and its clone are passed together with the whole offset of the
                    ' cell, which is counted from zero for every original.
                    entityClass.Translate(e, e3, translation)
                    e3.Close()
                    p += 1
                    translation(1) += spacing(1)
                Next
                translation(0) += spacing(0)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs on each validated move of the tracking point and rebuilds the preview grid.
    ''' </summary>
    Protected Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        UpdateEntities()
    End Sub

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Copy
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The setter raises EnabledChanged on every assignment, even when the value is
            ' unchanged.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ArrayRectangular
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Copy entities using a rectangular array."
        End Get
    End Property
End Class
